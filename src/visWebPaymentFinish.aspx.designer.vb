Partial Public Class visWebPaymentFinish
  
  '''<summary>
  '''frmWebPaymentFinish control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents frmWebPaymentFinish As Global.System.Web.UI.HtmlControls.HtmlForm
  
  '''<summary>
  '''cinema control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents cinema As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''cinemaid control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents cinemaid As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''film control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents film As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''sessiondate control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents sessiondate As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''sessiontime control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents sessiontime As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''bookingno control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents bookingno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''transno control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents transno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''bookingnumber control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents bookingnumber As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''products control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents products As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''email control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents email As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''cinemaop control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents cinemaop As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''txtOrderTotal control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents txtOrderTotal As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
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
  '''txtCinEmailCopyAddress control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents txtCinEmailCopyAddress As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''custname control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents custname As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''custphone control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents custphone As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''custmobilemake control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents custmobilemake As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''custmobilemodel control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents custmobilemodel As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''smstext control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents smstext As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''smsphonenum control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents smsphonenum As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''smsbookingno control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents smsbookingno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''smsmoviename control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents smsmoviename As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''smssessiontime control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents smssessiontime As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''smscinemaname control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents smscinemaname As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''txtSMSSuccess control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents txtSMSSuccess As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''txtLtyBalances control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents txtLtyBalances As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''txtLtyTimeoutErr control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents txtLtyTimeoutErr As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''txtCardInVista control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents txtCardInVista As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''txtEmailSent control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents txtEmailSent As Global.System.Web.UI.HtmlControls.HtmlInputHidden
  
  '''<summary>
  '''btnSubmit control.
  '''</summary>
  '''<remarks>
  '''Auto-generated field.
  '''To modify move field declaration from designer file to code-behind file.
  '''</remarks>
  Protected WithEvents btnSubmit As Global.System.Web.UI.WebControls.Button
End Class
