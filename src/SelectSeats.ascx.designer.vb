Option Strict On
Option Explicit On


''' <summary>
'''SelectSeats class.
'''</summary>
'''<remarks>
'''Auto-generated class.
'''</remarks>
Partial Public Class SelectSeats


    '''<summary>
    '''pnlUserMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlUserMessage As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''litOnRequestMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litOnRequestMessage As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''rptCommonMessageListings control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptCommonMessageListings As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''pnlWebSeating control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlWebSeating As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pPlaPremiumFormat control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pPlaPremiumFormat As Global.norraNix.Controls.BasicHtmlPlaceHolder

    '''<summary>
    '''pPlaStandardFormat control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pPlaStandardFormat As Global.norraNix.Controls.BasicHtmlPlaceHolder

    '''<summary>
    '''hdnSelectSeat control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hdnSelectSeat As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''pnlNoSeats control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents pnlNoSeats As Global.System.Web.UI.WebControls.Panel
End Class
