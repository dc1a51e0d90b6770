Option Strict On
Option Explicit On


Partial Public Class visWebPayment3DSecurePay

    '''<summary>
    '''frmWebPayment3DSecurePay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents frmWebPayment3DSecurePay As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''visLang control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents visLang As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''visAmountCents control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents visAmountCents As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''visBookingNo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents visBookingNo As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''visCinemaID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents visCinemaID As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''visName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents visName As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''visEmail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents visEmail As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''visPhone control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents visPhone As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''visMobileMake control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents visMobileMake As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''visMobileModel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents visMobileModel As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''visUserID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents visUserID As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''visSessionID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents visSessionID As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''visBankService control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents visBankService As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''visCardType control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents visCardType As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''visSendSMS control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents visSendSMS As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''visLoyaltyCard control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents visLoyaltyCard As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''visWebPay control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents visWebPay As Global.System.Web.UI.HtmlControls.HtmlInputHidden
End Class
