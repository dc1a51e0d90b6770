Option Strict On
Option Explicit On


Partial Public Class visShop

    '''<summary>
    '''visShop control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents visShop As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''cartControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cartControl As Global.InternetTicketing.Controls.WebForms.CartControl

    '''<summary>
    '''btnShopCheckout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnShopCheckout As Global.System.Web.UI.HtmlControls.HtmlButton

    '''<summary>
    '''txtDateOrderChanged control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtDateOrderChanged As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''assignGiftDialog control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents assignGiftDialog As Global.norraNix.Controls.AssignGiftDialog
End Class
