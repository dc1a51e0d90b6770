Option Strict On
Option Explicit On


Partial Public Class Payment

    '''<summary>
    '''paymentForm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents paymentForm As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''countdownTimer control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents countdownTimer As Global.InternetTicketing.Controls.WebForms.CountdownControl

    '''<summary>
    '''cancelOrder control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cancelOrder As Global.System.Web.UI.HtmlControls.HtmlButton

    '''<summary>
    '''pay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pay As Global.System.Web.UI.HtmlControls.HtmlButton
End Class
