Partial Public Class visConfirmation

    '''<summary>
    '''BreadcrumbControl control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents BreadcrumbControl As Global.InternetTicketing.Controls.WebForms.BreadcrumbControl

    '''<summary>
    '''Form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''cinemaid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents cinemaid As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''transno control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents transno As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtCinemaName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCinemaName As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtSessionTime control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSessionTime As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtMovieName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtMovieName As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtSessionDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSessionDate As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtBookingFee control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtBookingFee As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtOrderTotal control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtOrderTotal As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtTicketInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtTicketInfo As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtConcessionInfo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtConcessionInfo As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtOrderId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtOrderId As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtBookingNo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtBookingNo As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtBookingId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtBookingId As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtPickupComments control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtPickupComments As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtCustomerName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCustomerName As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtTicketVoucherSet control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtTicketVoucherSet As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtEmail control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtEmail As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtPrintAtHome control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtPrintAtHome As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtCinEmailDisplayName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCinEmailDisplayName As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtCinEmailFromAddress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCinEmailFromAddress As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtSMSSuccess control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtSMSSuccess As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtCinEmailCopyAddress control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCinEmailCopyAddress As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtLtyTimeoutErr control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtLtyTimeoutErr As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtLtyBalances control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtLtyBalances As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtEmailSent control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtEmailSent As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtTransNo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtTransNo As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtCardInVista control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCardInVista As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtCinemaID control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtCinemaID As Global.System.Web.UI.HtmlControls.HtmlInputHidden
End Class
