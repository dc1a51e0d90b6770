Option Strict On
Option Explicit On


Partial Public Class visTimeOut

    '''<summary>
    '''timeoutpage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents timeoutpage As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''btnTimeoutConfirm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnTimeoutConfirm As Global.System.Web.UI.HtmlControls.HtmlButton
End Class
