Partial Public Class visSelectTickets

    '''<summary>
    '''frmSelectTickets control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents frmSelectTickets As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''BreadcrumbControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BreadcrumbControl As Global.InternetTicketing.Controls.WebForms.BreadcrumbControl

    '''<summary>
    '''countdownTimer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents countdownTimer As Global.InternetTicketing.Controls.WebForms.CountdownControl

    '''<summary>
    '''cart control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cart As Global.InternetTicketing.Controls.WebForms.CartControl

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
    '''SelectTicketsPanel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SelectTicketsPanel As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''txtNoScriptWarning control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtNoScriptWarning As Global.System.Web.UI.WebControls.Literal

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
    '''ibtnOrderTickets control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ibtnOrderTickets As Global.System.Web.UI.HtmlControls.HtmlButton

    '''<summary>
    '''txtMovieRating control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMovieRating As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtCinemaId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCinemaId As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtSessionId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSessionId As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtCinemaName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCinemaName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtMovieName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMovieName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtSessionDateTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSessionDateTime As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtTechnicalDetails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtTechnicalDetails As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtDoNotRehydrate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtDoNotRehydrate As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtAllocatedSeating control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtAllocatedSeating As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtForceSeatSelection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtForceSeatSelection As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtEnableManualSeatSelection control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtEnableManualSeatSelection As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtHideAllVoucherRows control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtHideAllVoucherRows As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtEnableConcessionSales control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtEnableConcessionSales As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtVoucherSubmit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtVoucherSubmit As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtVoucherPINSubmit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtVoucherPINSubmit As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtDateOrderChanged control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtDateOrderChanged As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtCancelOrder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCancelOrder As Global.System.Web.UI.HtmlControls.HtmlInputHidden
End Class
