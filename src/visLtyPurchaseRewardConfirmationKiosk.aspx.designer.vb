Option Strict On
Option Explicit On


Partial Public Class visLtyPurchaseRewardConfirmationKiosk

    '''<summary>
    '''PageTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PageTitle As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''frmLtyRedeemConf control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents frmLtyRedeemConf As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''lblRedeemConfTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRedeemConfTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblRedeemConfDetails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRedeemConfDetails As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblItemLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblItemLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblItemValue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblItemValue As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPointsCodeLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPointsCodeLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPointsCodeValue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPointsCodeValue As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblRemainingPointsLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRemainingPointsLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblRemainingPointsValue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRemainingPointsValue As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPickupLocationDetails control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPickupLocationDetails As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPickupLocationLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPickupLocationLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddlCinemas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ddlCinemas As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''lblPickupLocationValue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPickupLocationValue As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblRewardPickupExpiry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblRewardPickupExpiry As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCollectionInstructions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblCollectionInstructions As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblMessage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''imgProcessing control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgProcessing As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''ibtnKioskBack control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ibtnKioskBack As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''ibtnCancel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ibtnCancel As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''ibtnConfirm control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ibtnConfirm As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lnkCloseWindow control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lnkCloseWindow As Global.System.Web.UI.HtmlControls.HtmlAnchor

    '''<summary>
    '''txtItemGroup control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtItemGroup As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtItemClass control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtItemClass As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtItemCode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtItemCode As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtItemName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtItemName As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtIsCollected control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtIsCollected As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtRecogId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtRecogId As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtPointsCost control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtPointsCost As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtLimitToComplexId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtLimitToComplexId As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtPickupNotes control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtPickupNotes As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtPickupExpiry control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtPickupExpiry As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtDaysToCollectReward control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtDaysToCollectReward As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtIsKioskMode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtIsKioskMode As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtQtyRemainingLabelId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtQtyRemainingLabelId As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtHidden control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtHidden As Global.System.Web.UI.WebControls.TextBox
End Class
