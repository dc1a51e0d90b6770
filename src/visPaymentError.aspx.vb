' Shows why a payment failed and offers to retry or cancel the order. Page_Load loads the order
' and its web-payment data set into fields that InitLang and the Try Again handler read later. On
' a first request it checks the payment-attempt limit; if the limit is exceeded, it cancels the
' order and redirects to the error page. Otherwise it resets a started payment and then sets the
' language and the error text. The error text is picked from the ErrCode query value, and some
' codes read extra data from the query string or the payment payload. The Cancel button cancels
' the order and goes home. Try Again checks the limit again, clears the stored error messages and
' goes back to the confirm page.
Imports System.Linq
Imports Ninject
Imports Vista.Connect.WebClient

Partial Class visPaymentError
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' All three services are resolved from the Ninject kernel each time a page instance is
    ''' created.
    ''' </summary>
    Private ReadOnly _logger As Vista.Web.ILogger = Vista.Web.DependencyModule.Kernel.Get(Of Vista.Web.ILogger)()
    Private ReadOnly _configurationService As Vista.Connect.Services.IConfigurationService = Vista.Web.DependencyModule.Kernel.Get(Of Vista.Connect.Services.IConfigurationService)()
    Private ReadOnly _maxPaymentAttemptsService As Vista.Connect.Services.IMaxPaymentAttemptsService = Vista.Web.DependencyModule.Kernel.Get(Of Vista.Connect.Services.IMaxPaymentAttemptsService)()

    Private _webClientOrder As Order
    Private _webOrderDataSet As DataSet

    Private _currentLangCode As String

#Region " Constants "

    ''' <summary>
    ''' These are the values expected in the ErrCode query string and matched in InitLang.
    ''' </summary>
    Private Const WebpayErrUserCancelled As String = "01"
    Private Const WebpayErrGeneralError As String = "05"
    Private Const WebpayErrPaymentPromotion As String = "06"
    Private Const WebpayErrCustom As String = "07"
    Private Const WebpayErrPaymentDeclined As String = "08"

#End Region

    ''' <summary>
    ''' The constructor is empty, but the field initialisers above still run when the page instance
    ''' is built.
    ''' </summary>
    Protected Sub New()
    End Sub

#Region " Page Events "

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim strStatus As String = Nothing

        If GetOrder() Then
            ' The payment data is loaded before anything else so InitLang can read the custom
            ' error messages from it. The returned status is not checked.
            _webOrderDataSet = _webClientOrder.GetWebPaymentData(_webClientOrder.UserId, strStatus)
            ' The limit is checked only on first requests; postbacks from Try Again repeat the
            ' check in their own handler.
            If Not IsPostBack AndAlso _maxPaymentAttemptsService.IsMaxPaymentAttemptsExceeded(_webClientOrder.UserId) Then
                CancelOrder()
                ' This runs before the redirect because RedirectToExceedErrorPage appends
                ' _currentLangCode, which is otherwise still unset here.
                InitClassLevelVariables()
                RedirectToExceedErrorPage()
                ' RedirectToExceedErrorPage does not end the response, so this Return is what
                ' stops the rest of the page setup.
                Return
            End If
            ' This also runs on postbacks, so the payment status is reset before either button
            ' handler runs.
            If _webClientOrder.PaymentStarted Then
                _webClientOrder.ResetPaymentStatus()
            End If
        End If

        ' These steps still run when GetOrder fails, so the page shows an error message even with
        ' no order loaded.
        InitClassLevelVariables()
        InitLang()
        ShowBankDisplayData()

    End Sub

#End Region

#Region " Initialisation "

    ' Initialise module level variables
    Private Sub InitClassLevelVariables()
        Try
            If _configurationService.IsDualLanguage Then
                _currentLangCode = Request.QueryString("visLang")
                ' Any value other than exactly "1" or "2" becomes "1"; for example, visLang=9
                ' gives "1".
                If _currentLangCode = "" Or _currentLangCode Is Nothing Or (_currentLangCode <> "1" And _currentLangCode <> "2") Then
                    _currentLangCode = "1"
                End If
            Else
                _currentLangCode = "1"
            End If
        Catch
            _currentLangCode = "1"
        End Try
    End Sub

    ' Initialise labels/menus etc.
    Private Sub InitLang()

        ' A missing ErrCode is treated as "05", the general error. Unknown codes reach Case Else
        ' and get the same generic text.
        Dim errCode As String = Nz(Request.QueryString("ErrCode"), WebpayErrGeneralError)

        Select Case errCode
            Case WebpayErrUserCancelled
                lblError.Text = GetLanguageElement("lblError_CancelledByUser")

            Case WebpayErrGeneralError
                lblError.Text = GetLanguageElement("lblError")

            Case WebpayErrPaymentPromotion
                'Display text and replace <TICKET_NAME> in the text with the name of the ticket that caused the error
                Dim ticketName As String = ReturnErrorTicketName(Request.QueryString("Info"))
                lblError.Text = GetLanguageElement("lblError_PaymentPromotionFail")
                lblError.Text = lblError.Text.Replace("<TICKET_NAME>", ticketName)

            Case WebpayErrCustom
                'Get custom error message from webPayment payload. Fall back to default message if nothing supplied.
                If Not (_webClientOrder Is Nothing) Then
                    Dim langOneMessage = CStr(GetWebPaymentDataItem("OrderWP_strErrorMessage"))
                    Dim langTwoMessage = CStr(GetWebPaymentDataItem("OrderWP_strErrorMessageAlt"))
                    If _currentLangCode = "2" Then
                        ' A missing or empty message in the chosen language falls back to the
                        ' generic lblError text.
                        If String.IsNullOrEmpty(langTwoMessage) Then
                            lblError.Text = GetLanguageElement("lblError")
                        Else
                            lblError.Text = langTwoMessage
                        End If
                    Else
                        If String.IsNullOrEmpty(langOneMessage) Then
                            lblError.Text = GetLanguageElement("lblError")
                        Else
                            lblError.Text = langOneMessage
                        End If
                    End If
                Else
                    lblError.Text = GetLanguageElement("lblError")
                End If

            Case WebpayErrPaymentDeclined
                ' This text comes from a localisation resource rather than the page's language
                ' text entries.
                lblError.Text = InternetTicketing.Infrastructure.Localisation.PaymentError.PaymentDeclined

            Case Else
                lblError.Text = GetLanguageElement("lblError")

        End Select

    End Sub

#End Region

#Region "Cancel Order"

    'Cancel the order
    Private Sub CancelOrder()
        Try
            ' The order is fetched again so cancellation acts on its current state. Any exception,
            ' including one from a missing order, is logged and swallowed.
            GetOrder()
            ' Only orders that hold something are cancelled.
            If _webClientOrder.TotalOrderCount() > 0 Then
                Dim strStatus As String = ""
                If Not _webClientOrder.Cancel(strStatus) Then
                    ' If the direct cancel returns False, the order is handed over for later
                    ' cancelling instead.
                    _webClientOrder.MoveOrderForCancelling(strStatus)
                End If
            End If
        Catch ex As Exception
            _logger.LogException(ex)
        End Try
    End Sub

    ' Get the order object
    Private Function GetOrder() As Boolean
        Dim strStatus As String = Nothing

        Try
            Dim strUserSessionId As String

            strUserSessionId = GetUserSessionID(Context)
            ' A blank session ID cannot be tied to an order, so the method returns False before
            ' any order lookup.
            If Trim(strUserSessionId) = "" Then
                _logger.LogMessage("Customer ID cannot be resolved, therefore could not make an order for this customer as could not uniquely identify them.")
                Return False
            End If
            _webClientOrder = visUtilities.GetOrder(strUserSessionId, strStatus)

        Catch ex As Exception
            _logger.LogException(ex)
        End Try

        ' After an exception strStatus is still Nothing, which compares unequal to "OK", so the
        ' method returns False.
        If _webClientOrder Is Nothing OrElse strStatus <> "OK" Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region

#Region " Try again / cancel button clicked "

    ' Cancel button clicked
    Private Sub OnCancelButtonClick(sender As Object, e As EventArgs) Handles ibtnCancel.ServerClick
        ' The order is cancelled before leaving, so nothing stays held once the visitor goes home.
        CancelOrder()
        Response.Redirect(InternetTicketing.Infrastructure.Routing.BrowsingUrls.GetHomeUrl(IsPrimaryLang))
    End Sub

    ' Try again button clicked
    Private Sub OnTryAgainButtonClick(sender As Object, e As EventArgs) Handles ibtnTryAgain.ServerClick
        ' By this point Page_Load has already loaded the order. This check covers postbacks, which
        ' Page_Load's own check skips.
        If _webClientOrder IsNot Nothing AndAlso _maxPaymentAttemptsService.IsMaxPaymentAttemptsExceeded(_webClientOrder.UserId) Then
            RedirectToExceedErrorPage()
            Return
        End If

        If _webClientOrder IsNot Nothing Then
            Dim strStatus As String = Nothing
            ' Clears both language versions of the stored error message before the visitor returns
            ' to the confirm page.
            _webClientOrder.SetWebPaymentErrorMessage("", "", strStatus)
        End If
        Response.Redirect(InternetTicketing.Infrastructure.Routing.TicketingUrls.GetConfirmUrl(IsPrimaryLang))
    End Sub

#End Region

#Region " Helper methods "

#Region " Is Primary Lang "

    Private ReadOnly Property IsPrimaryLang() As Boolean
        Get
            ' Every code other than "2", including an unset one, counts as the primary language.
            Return _currentLangCode <> "2"
        End Get
    End Property

#End Region

#Region " Return error ticket name "

    ' Return the erroring ticket name from the ticket code
    Private Function ReturnErrorTicketName(ByVal ticketCode As String) As String

        Dim objDS As DataSet
        Dim objWebClient As DataServices
        Dim strStatus As String = Nothing
        Dim strTicketType As String
        Dim strPriceCode As String
        Dim strAttributeCode As String
        Dim strTicketTypeCodes() As String
        Dim ticketName As String

        objWebClient = GetDataServices()

        Try

            'Parse the string into the three codes
            strTicketTypeCodes = ticketCode.Split("|"c)
            strTicketType = strTicketTypeCodes(0)
            strPriceCode = strTicketTypeCodes(1)
            strAttributeCode = strTicketTypeCodes(2)

            objDS = objWebClient.GetTicketTypeDetail(strTicketType, CInt(strPriceCode), strAttributeCode, strStatus)

            If objDS Is Nothing Then
                ticketName = ""
                'Exit here - this should never happen
                Return ticketName
            ElseIf objDS.Tables.Count > 0 AndAlso objDS.Tables(0).Rows.Count > 0 Then

                ' The description column is chosen by language: the "_2" column for language 2,
                ' the plain column otherwise.
                If _currentLangCode = "2" Then
                    ticketName = Nz(objDS.Tables(0).Rows(0).Item("Price_strTicket_Type_Description_2"), "")
                Else
                    ticketName = Nz(objDS.Tables(0).Rows(0).Item("Price_strTicket_Type_Description"), "")
                End If
                Return ticketName
            Else
                ticketName = ""
                Return ticketName
            End If
        Catch
            ' The Finally block below disposes the data services client on every path, including
            ' this one and the earlier returns.
            Return ""
        Finally
            'Close the connection to the web service
            objWebClient.Dispose()
        End Try

    End Function

#End Region

#Region " GetWebPaymentData from order object "

    Private Function GetWebPaymentDataItem(ByVal itemName As String) As Object
        ' Returns Nothing when there is no order, no data table or row, or the column holds
        ' DBNull.
        If _webClientOrder Is Nothing Then
            Return Nothing
        End If
        If Not _webOrderDataSet Is Nothing AndAlso _
        Not _webOrderDataSet.Tables Is Nothing AndAlso _
        _webOrderDataSet.Tables.Count > 0 AndAlso _
        _webOrderDataSet.Tables(0).Rows.Count > 0 AndAlso _
        Not IsDBNull(_webOrderDataSet.Tables(0).Rows(0).Item(itemName)) Then
            Return _webOrderDataSet.Tables(0).Rows(0).Item(itemName)
        End If
        Return Nothing
    End Function

#End Region

#Region " Render the bank display data "

    Private Sub ShowBankDisplayData()
        ' The bank display data is filled in only on the first request, not on postbacks.
        If Not Page.IsPostBack Then
            If WebVPMClientUtility.IsDisplayDataAvailable() Then
                divBankDisplayData.InnerHtml = WebVPMClientUtility.GetDisplayDataAsHTML(_currentLangCode)
            Else
                divBankDisplayData.Visible = False
            End If
        End If
    End Sub

#End Region

#Region " Redirect method calls "

    Private Sub RedirectToExceedErrorPage()
        Dim ErrorPageUrl = "visError.aspx?AltMessage=MaxPaymentAttempts"
        If visConfigSettings.DualLanguageMode() Then ErrorPageUrl &= "&visLang=" & _currentLangCode
        ' Passing False does not end the response. CompleteRequest skips the rest of the request
        ' pipeline, and the caller returns on its own.
        Response.Redirect(ErrorPageUrl, False)
        Context.ApplicationInstance.CompleteRequest()
    End Sub
#End Region

    Private Function GetLanguageElement(ByVal langElementKey As String, Optional ByVal defaultText As String = "") As String
        ' Reads the text for this page and the current language, using defaultText when the key
        ' has no entry.
        Return visUtilities.ReadText("visPaymentError", _currentLangCode, langElementKey, defaultText)
    End Function

#End Region

End Class
