Partial Public Class visSelectSeats
    
    '''<summary>
    '''frmSelectSeats control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents frmSelectSeats As Global.System.Web.UI.HtmlControls.HtmlForm
    
    '''<summary>
    '''breadcrumbControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents breadcrumbControl As Global.InternetTicketing.Controls.WebForms.BreadcrumbControl
    
    '''<summary>
    '''countdownTimer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents countdownTimer As Global.InternetTicketing.Controls.WebForms.CountdownControl
    
    '''<summary>
    '''cartControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cartControl As Global.InternetTicketing.Controls.WebForms.CartControl
    
    '''<summary>
    '''SessionOverviewControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SessionOverviewControl As Global.norraNix.Controls.SessionOverview
    
    '''<summary>
    '''SignInRequriedWidget control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SignInRequriedWidget As Global.norraNix.SignInRequiredWidget
    
    '''<summary>
    '''SelectSeatsPanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SelectSeatsPanel As Global.System.Web.UI.WebControls.Panel
    
    '''<summary>
    '''SignInWidget control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SignInWidget As Global.norraNix.SignInWidget
    
    '''<summary>
    '''SignedInWidget control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SignedInWidget As Global.norraNix.SignedInWidget
    
    '''<summary>
    '''divSeatMap control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divSeatMap As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    
    '''<summary>
    '''objSeatPlan control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents objSeatPlan As Global.visWebSeatingControl.SeatingControl
    
    '''<summary>
    '''ibtnNext control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ibtnNext As Global.System.Web.UI.HtmlControls.HtmlButton
    
    '''<summary>
    '''txtSeatInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSeatInfo As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''txtDateOrderChanged control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtDateOrderChanged As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''txtSeatSelectionTemp control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSeatSelectionTemp As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''txtSeatFirstSeatCount control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSeatFirstSeatCount As Global.System.Web.UI.HtmlControls.HtmlInputHidden
End Class
