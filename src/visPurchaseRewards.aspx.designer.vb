Option Strict On
Option Explicit On

Partial Public Class visPurchaseRewards

    '''<summary>
    '''frmPayWithPoints control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents frmPayWithPoints As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''lblBlurb control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblBlurb As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblItemHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblItemHeader As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPriceHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPriceHeader As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPointsRequiredHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPointsRequiredHeader As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPointsUsedHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblPointsUsedHeader As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''rptPayWithPoints control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptPayWithPoints As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''lblTotalPointsAvailableLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTotalPointsAvailableLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblTotalPointsAvailableValue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTotalPointsAvailableValue As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblAmountSavedLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAmountSavedLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblAmountSavedValue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblAmountSavedValue As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblTotalPointsUsedLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTotalPointsUsedLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblTotalPointsUsedValue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblTotalPointsUsedValue As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblOrderTotalLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblOrderTotalLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblOrderTotalValue control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblOrderTotalValue As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ibtnChangeTickets control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ibtnChangeTickets As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''ibtnChangeSession control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ibtnChangeSession As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''ibtnNext control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ibtnNext As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''ibtnSelectConcessions control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ibtnSelectConcessions As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''ibtnSelectSeatsClick control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ibtnSelectSeatsClick As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''imgProcessing control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgProcessing As Global.System.Web.UI.WebControls.Image
End Class
