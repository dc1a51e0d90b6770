Option Strict On
Option Explicit On


Partial Public Class visSelectConcessions

    '''<summary>
    '''frmSelectConcessions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents frmSelectConcessions As Global.System.Web.UI.HtmlControls.HtmlForm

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
    '''txtPromotionCode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtPromotionCode As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''btnConcessionsNext control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnConcessionsNext As Global.System.Web.UI.HtmlControls.HtmlButton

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

    '''<summary>
    '''SessionOverviewControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SessionOverviewControl As Global.norraNix.Controls.SessionOverview
End Class
