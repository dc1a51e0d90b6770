Partial Public Class SelectSeatsDialog

    '''<summary>
    '''frmSelectSeats Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents frmSelectSeats As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''countdownTimer Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents countdownTimer As Global.InternetTicketing.Controls.WebForms.CountdownControl

    '''<summary>
    '''rptSessions Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptSessions As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''divSeatMap Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divSeatMap As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''objSeatPlan Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents objSeatPlan As Global.visWebSeatingControl.SeatingControl

    '''<summary>
    '''ibtnNext Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ibtnNext As Global.System.Web.UI.HtmlControls.HtmlButton

    '''<summary>
    '''txtSeatInfo Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSeatInfo As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtDateOrderChanged Control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtDateOrderChanged As Global.System.Web.UI.HtmlControls.HtmlInputHidden
End Class
