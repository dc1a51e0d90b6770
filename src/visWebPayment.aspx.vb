#Region " Imports "

Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports Ninject
Imports InternetTicketing.Controls.WebForms
Imports InternetTicketing.Domain
Imports InternetTicketing.Domain.Services
Imports InternetTicketing.Infrastructure.Localisation
Imports InternetTicketing.Infrastructure.Routing
Imports InternetTicketing.Infrastructure.Security
Imports Vista.Connect
Imports Vista.Connect.Repositories
Imports Vista.Connect.Services
Imports Vista.Web
Imports Vista.Web.DependencyModule
Imports Vista.Web.Metadata
Imports Vista.Web.Repository

#End Region

Partial Public Class [Payment]
    Inherits Page

#Region " Fields "

    ''' <summary>
    ''' Each service below is resolved once per page instance in the constructor and then shared by
    ''' every handler for that request.
    ''' </summary>
    Private ReadOnly _orderRepository As IOrderRepository
    Private ReadOnly _orderPaymentRespository As IOrderPaymentRepository
    Private ReadOnly _loyaltyMemberRepository As ILoyaltyMemberSessionRepository
    Private ReadOnly _formattingService As IFormattingService
    Private ReadOnly _orderPaymentService As IOrderPaymentService
    Private ReadOnly _paymentFieldConfigurationService As IPaymentFieldConfigurationService
    Private ReadOnly _orderDomainService As OrderDomainService
    Private ReadOnly _userSessionService As IUserSessionService
    Private ReadOnly _formsAuthentication As IFormsAuthentication
    Private ReadOnly _userLanguageService As IUserLanguageService
    Private ReadOnly _configurationService As IConfigurationService
    Private ReadOnly _languageRepository As IGetAllRepository(Of Language)
    Private ReadOnly _maxPaymentAttemptsService As IMaxPaymentAttemptsService
    Private ReadOnly _internetTicketingConfigurationService As IInternetTicketingConfigurationService
    Private ReadOnly _logger As ILogger

    ''' <summary>
    ''' Loaded fresh on every request by LoadOrder; every later step in the page lifecycle reads it.
    ''' </summary>
    Private _order As Order
    ''' <summary>
    ''' Rebuilt on every request, postbacks included, so the click handlers can write
    ''' ValidationErrorMessage and SecureRedirectData into it.
    ''' </summary>
    Protected Model As PaymentViewModel

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Dependencies are pulled from the Ninject Kernel rather than injected, because Web Forms
    ''' creates the page instance itself.
    ''' </summary>
    Protected Sub New()
        _orderRepository = Kernel.Get(Of IOrderRepository)()
        _orderPaymentRespository = Kernel.Get(Of IOrderPaymentRepository)()
        _loyaltyMemberRepository = Kernel.Get(Of ILoyaltyMemberSessionRepository)()
        _formattingService = Kernel.Get(Of IFormattingService)()
        _paymentFieldConfigurationService = Kernel.Get(Of IPaymentFieldConfigurationService)()
        _orderPaymentService = Kernel.Get(Of IOrderPaymentService)()
        _userSessionService = Kernel.Get(Of IUserSessionService)()
        _formsAuthentication = Kernel.Get(Of IFormsAuthentication)()
        _orderDomainService = Kernel.Get(Of OrderDomainService)()
        _userLanguageService = Kernel.Get(Of IUserLanguageService)()
        _configurationService = Kernel.Get(Of IConfigurationService)()
        _languageRepository = Kernel.Get(Of IGetAllRepository(Of Language))()
        _maxPaymentAttemptsService = Kernel.Get(Of IMaxPaymentAttemptsService)()
        _logger = Kernel.Get(Of ILogger)()
        _internetTicketingConfigurationService = Kernel.Get(Of IInternetTicketingConfigurationService)()
    End Sub

#End Region

#Region " Event Methods "

    ''' <summary>
    ''' The order must be loaded first, because the countdown and view model both read _order. The
    ''' view model is built before postback events fire, because OnPayServerClick and
    ''' PopulatePaymentFieldsFromFormPost rely on Model already existing.
    ''' </summary>
    Private Sub OnPageLoad(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadOrder()
        SetupCountdownControl()
        LoadViewModel()
        If Not IsPostBack Then
            AutoPopulateFields()
        End If
    End Sub

    Private Sub LoadViewModel()
        ' AmountToCharge is copied from the order total, and CanSaveCardToWallet later decides
        ' whether the posted wallet checkbox is honoured at all.
        Model = New PaymentViewModel() With
           {
               .AmountToCharge = _order.TotalPrice,
               .FormattingService = _formattingService,
               .FieldMetadata = _paymentFieldConfigurationService.GetPaymentFieldsMetadata(),
               .CanSaveCardToWallet = _orderPaymentService.CanSaveCardToWalletForOrder(_order)
           }
    End Sub


    Private Sub OnPayServerClick(sender As Object, e As EventArgs) Handles pay.ServerClick
        ' The user session id is used as the order identifier in every trace message on this page.
        _logger.LogTrace("Payment.aspx", "Submit", String.Format("Submit payment pressed by user for order {0}", _order.UserSessionId))

        ' A repeated submit on an order that is already paid skips charging again and goes
        ' straight to the finish page.
        If _order.IsFullyPaid Then
            _logger.LogTrace("Payment.aspx", "OnPayServerClick", String.Format("Order {0} is already fully paid - redirecting to PaymentFinish", _order.UserSessionId))
            RedirectToPaymentFinish()
            Return
        End If

        'Extract the data entered by the user into a PaymentFields object           
        Dim paymentFields As New PaymentFields()
        PopulatePaymentFieldsFromFormPost(paymentFields, Request.Form)


        'Run any configured validation on the fields
        Dim validationResult = _orderPaymentService.ValidatePaymentFields(paymentFields)
        If Not validationResult.IsValid Then
            ' Only the first validation error is shown, and the method stops before any payment
            ' attempt is made.
            Model.ValidationErrorMessage = validationResult.ValidationError.First()
            Return
        End If

        'Create the HttpHeaderPaymentInfo object with the header info
        Dim httpHeaderPaymentInfo As HttpHeaderPaymentInfo = New HttpHeaderPaymentInfo()
        PopulateHttpHeaderPaymentInfo(httpHeaderPaymentInfo)

        'Make the payment
        Dim cultureInfo As String = If(_userLanguageService.IsPrimaryLang(), _configurationService.PrimaryDataLanguage, _configurationService.AlternateDataLanguage)
        Dim selectedLanguage = _languageRepository.GetAll().FirstOrDefault(Function(l) l.FileName = cultureInfo)
        Dim languageCode = If(selectedLanguage IsNot Nothing, selectedLanguage.IETFTag, "")
        Dim paymentResult = _orderPaymentService.PayForEntireOrder(_order, paymentFields, httpHeaderPaymentInfo, languageCode)

        'Check there were no errors in the payment
        If Not paymentResult.IsSuccessful Then
            'Payment failure
            If _maxPaymentAttemptsService.IsMaxPaymentAttemptsExceeded(_order.UserSessionId) Then
                ' Once the attempt limit is reached, the user is sent to the error page instead of
                ' being shown the form again.
                _logger.LogTrace("Payment.aspx", "Submit", String.Format("Payment failed for order {0} and max retry attempts exceeded - redirecting to error page", _order.UserSessionId))
                ' Passing False stops Response.Redirect from aborting the thread, and
                ' CompleteRequest then skips the rest of the pipeline.
                Response.Redirect("visError.aspx?AltMessage=MaxPaymentAttempts", False)
                Context.ApplicationInstance.CompleteRequest()
                Exit Sub
            End If

            ' This text goes into the trace below, but SetPaymentNotSuccessfulMessage then
            ' overwrites what the user actually sees.
            Model.ValidationErrorMessage = PaymentUtilities.GetPaymentErrorTextFromResult(paymentResult)
            _logger.LogTrace("Payment.aspx", "Submit", String.Format("Payment failed for order {0} but retry attempts left - error {1}", _order.UserSessionId, Model.ValidationErrorMessage))

            'update the error message based on the ErrorCode of the result, and also if payment is a duplicatepayment return a specific message for this.
            'We can get a duplicate payment error if we allow retries for a payment that we have already attempted, but lost the wcf response to.

            SetPaymentNotSuccessfulMessage(paymentResult)

            ' On a failed payment the page simply re-renders with the error message, so the user
            ' can retry.
            Exit Sub
        End If

        'Payment successful, do we need to redirect the user (3D-secure sites)
        If (paymentResult.Requires3dRedirect) Then

            ' For 3-D Secure no server-side redirect happens; the redirect values are left in
            ' Model for the page to use.
            PopulateRedirectionModel(paymentFields, paymentResult)

            ' When the gateway returns an authorisation code, it is stored on the payment fields
            ' before they are persisted.
            If paymentResult.ThreeDRedirectData.ContainsKey("AuthorisationCode") Then
                paymentFields.GatewayAuthId = paymentResult.ThreeDRedirectData("AuthorisationCode")
            End If

            ' Both the 3-D Secure branch and the direct branch persist the web payment data before
            ' the request ends.
            _orderPaymentService.UpdateWebPaymentData(_order, paymentFields)

            _logger.LogTrace("Payment.aspx", "Submit", String.Format("Payment request complete for 3DS payment for order {0}", _order.UserSessionId))
        Else
            'No redirect, so go straight to payment finish
            _orderPaymentService.UpdateWebPaymentData(_order, paymentFields)

            _logger.LogTrace("Payment.aspx", "Submit", String.Format("Payment request complete for order {0} - redirecting to PaymentFinish", _order.UserSessionId))
            ' Only the non-3-D Secure path reaches the finish page from here.
            RedirectToPaymentFinish()
        End If
    End Sub

    Private Sub RedirectToPaymentFinish()
        ' Redirects without ending the response immediately, and pairs with CompleteRequest to
        ' skip the remaining request stages.
        Response.Redirect("visWebPaymentFinish.aspx?visWebPay=Y", False)
        Context.ApplicationInstance.CompleteRequest()
    End Sub

    ''' <summary>
    ''' Checks apply in this order: declined, then post-charge error, then duplicate payment, then
    ''' generic error. For example, a declined message "Declined" with code "D1" shows as "Declined
    ''' (D1)".
    ''' </summary>
    Private Sub SetPaymentNotSuccessfulMessage(paymentResult As OrderPaymentResult)
        If paymentResult.PaymentDeclined Then
            Model.ValidationErrorMessage = $"{paymentResult.PaymentDeclinedMessage} ({paymentResult.PaymentDeclinedErrorCode})"
        ElseIf paymentResult.IsPostChargeError Then
            Model.ValidationErrorMessage = PaymentError.PaymentResultErrorPostCharge
        ElseIf paymentResult.IsDuplicatePaymentError Then
            Model.ValidationErrorMessage = PaymentError.PaymentResultErrorDuplicatePayment
        Else
            Model.ValidationErrorMessage = PaymentError.PaymentResultError
        End If
    End Sub

    ''' <summary>
    ''' Copies the browser's Accept and User-Agent headers for the payment call; a missing header
    ''' leaves its property Nothing.
    ''' </summary>
    Private Sub PopulateHttpHeaderPaymentInfo(ByVal httpHeaderPaymentInfo As HttpHeaderPaymentInfo)
        httpHeaderPaymentInfo.Accept = Request.Headers("Accept")
        httpHeaderPaymentInfo.UserAgent = Request.Headers("User-Agent")
    End Sub

    Private Sub OnCancelServerClick(sender As Object, e As EventArgs) Handles cancelOrder.ServerClick
        Dim outcome As String = Nothing
        ' Passes both the order fetched through visUtilities and the page's loaded _order to
        ' CancelOrder.
        _orderDomainService.CancelOrder(visUtilities.GetOrder(_userSessionService.GetUserSessionId(), outcome), _order)
        ' This overload ends the response at once, so nothing runs after the redirect.
        Response.Redirect("~/CancelUserSession.aspx")
    End Sub

#End Region

#Region " Tidy Methods / Functions "

    ''' <summary>
    ''' Builds up _order in three steps: the order by user session id, then its payments, then the
    ''' loyalty member from the forms authentication context.
    ''' </summary>
    Private Sub LoadOrder()
        Dim userSessionId = _userSessionService.GetUserSessionId()
        _order = _orderRepository.GetByUserSessionId(userSessionId)

        'Load the payments for the order separately (will probably have wide impact on rest of app if we change getorder)
        _orderPaymentRespository.LoadPaymentsForOrder(_order)

        'Load the loyalty member cookie data into the order
        Dim loyaltyMemberContext = _formsAuthentication.GetLoyaltyMemberContext(userSessionId)
        ' The loyalty member context comes from forms authentication for the same session id that
        ' was used to load the order.
        _loyaltyMemberRepository.LoadLoyaltyMemberForOrder(_order, loyaltyMemberContext)
    End Sub

    Private Sub SetupCountdownControl()
        ' With no order loaded, the countdown control is left untouched.
        If _order Is Nothing Then Return

        'use last updated time instead of dateandtime when setting up the countdownTimer
        Dim orderMonitor As New OrderTimeTracker()
        ' The countdown is measured from the order's last update. When that has no value,
        ' StartTime keeps its default.
        If _order.LastUpdatedTime.HasValue Then
            orderMonitor.StartTime = _order.LastUpdatedTime.Value
        End If
        orderMonitor.TimeLimit = _internetTicketingConfigurationService.OrderTimeLimitInSeconds

        countdownTimer.OrderTimeTracker = orderMonitor
        ' The timeout URL carries the last updated time in round-trip "o" format. When it is
        ' missing, DateTime.MinValue is sent, as "0001-01-01T00:00:00.0000000".
        countdownTimer.TimeoutUrl = TicketingUrls.GetTimeoutUrl(TimeoutPageModes.Timed, _userLanguageService.IsPrimaryLang(), _order.LastUpdatedTime.GetValueOrDefault().ToString("o", CultureInfo.InvariantCulture))

        countdownTimer.Visible = True
    End Sub

    ''' <summary>
    ''' Called only on the first, non-postback load and does nothing.
    ''' </summary>
    Private Sub AutoPopulateFields()
    End Sub

    ''' <summary>
    ''' Maps posted form values onto PaymentFields by input name. A missing input yields Nothing for
    ''' the matching string property.
    ''' </summary>
    Private Sub PopulatePaymentFieldsFromFormPost(paymentFields As PaymentFields, formPostValues As NameValueCollection)
        paymentFields.CardType = formPostValues("card-type")
        paymentFields.CardName = formPostValues("card-name")
        paymentFields.CardNumber = formPostValues("card-number")
        paymentFields.CardCVC = formPostValues("card-cvc")
        paymentFields.ZipCode = formPostValues("zip-code")
        paymentFields.BankAccountNumber = formPostValues("bank-account-number")
        paymentFields.BankSortCode = formPostValues("bank-sort-code")
        paymentFields.BankName = formPostValues("bank-name")
        paymentFields.CardIssueNumber = formPostValues("card-issue-number")

        'For the year/month pickers, only populate the fields if all data has been entered
        'NOTE: Explicit conversion of date values into UTC to store them
        If IsYearMonthPickerFullyEntered(formPostValues, "card-expiry", "card-expiry-year", "card-expiry-month") Then
            ' Parsed with the invariant culture and adjusted to UTC. A value that cannot be parsed
            ' throws a FormatException.
            paymentFields.CardExpiryDate = DateTime.Parse(formPostValues("card-expiry"), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal)
        End If

        ' The valid-from date uses the same rule: it is set only when the combined field and both
        ' its year and month parts are present and non-blank.
        If IsYearMonthPickerFullyEntered(formPostValues, "card-valid-from", "card-valid-from-year", "card-valid-from-month") Then
            paymentFields.CardValidFromDate = DateTime.Parse(formPostValues("card-valid-from"), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal)
        End If

        'Populate the number of instalments if we have been supplied with a value AND
        'the value that we have parses to a valid integer.  If not we just don't
        'set the instalments (less error prone this way).
        Dim instalments As Integer
        ' A missing or non-numeric instalment value leaves NumberOfInstalments untouched rather
        ' than failing.
        If Integer.TryParse(formPostValues("number-of-instalments"), instalments) Then
            paymentFields.NumberOfInstalments = instalments
        End If

        ' A checkbox is only posted when ticked, so its key is present only then. The value counts
        ' only if the order allows saving to the wallet and equals "on" in any letter case.
        If (Model.CanSaveCardToWallet And formPostValues.AllKeys.Contains("save-card-to-wallet")) Then
            paymentFields.SaveCardToWallet =
                formPostValues("save-card-to-wallet").Equals("on", StringComparison.OrdinalIgnoreCase)
        End If
    End Sub

    ''' <summary>
    ''' Returns False at the first key that is absent or blank; with no keys supplied, it returns
    ''' True.
    ''' </summary>
    Private Function IsYearMonthPickerFullyEntered(formPostValues As NameValueCollection, ParamArray formKeys() As String) As Boolean
        For Each formKey In formKeys
            If Not formPostValues.AllKeys.Contains(formKey) Then Return False
            If String.IsNullOrWhiteSpace(formPostValues(formKey)) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Fills the four values the 3-D Secure redirect needs: RedirectUrl, MD, PaReq and TermUrl.
    ''' </summary>
    Private Sub PopulateRedirectionModel(paymentFields As PaymentFields, paymentResult As OrderPaymentResult)
        Model.SecureRedirectData = New Dictionary(Of String, String)

        ' Stays empty when the card number has ten characters or fewer.
        Dim md = String.Empty

        ' First we have to strip the first 6 digits from the card number as we don't pass these to
        'the  issuing bank (they are determined by the merchant ID).
        If paymentFields.CardNumber.Length > 10 Then
            ' Removes the first six and the last four characters of the card number. For a
            ' 16-digit number, Substring(6, 6) keeps digits 7 to 12. The session id, those digits
            ' and the InvokeNum result for the CVC are joined with underscores.
            md = String.Format("{0}_{1}_{2}", _userSessionService.GetUserSessionId(),
                  paymentFields.CardNumber.Substring(6, paymentFields.CardNumber.Length - 10),
                  visUtilities.InvokeNum("SET_NUM", paymentFields.CardCVC))
        End If

        ' Replacing "//" with "/" merges the slashes between ApplicationPath and the page name.
        ' For ApplicationPath "/", "host//visWeb..." becomes "host/visWeb...". The scheme is added
        ' afterwards, so its own "//" is left alone.
        Dim md_termUrl As String = (Request.Url.Authority & Request.ApplicationPath & "/visWebPayment3DSecureWait.aspx").Replace("//", "/")
        ' Only the exact setting "Y" produces an http URL; any other value, or a missing setting,
        ' gives https.
        If ConfigurationManager.AppSettings("TestWithoutSSL") = "Y" Then
            md_termUrl = "http://" & md_termUrl
        Else
            md_termUrl = "https://" & md_termUrl
        End If
        ' Carriage returns and line feeds are removed from the PaReq value before it is stored.
        Dim md_paReq = paymentResult.ThreeDRedirectData("PaReq").Replace(ControlChars.Cr, "").Replace(ControlChars.Lf, "")

        Model.SecureRedirectData.Add("RedirectUrl", paymentResult.ThreeDRedirectData("RedirectUrl"))
        Model.SecureRedirectData.Add("MD", md)
        Model.SecureRedirectData.Add("PaReq", md_paReq)
        Model.SecureRedirectData.Add("TermUrl", md_termUrl)
    End Sub

#End Region
End Class

''' <summary>
''' Carries the per-request values the payment page displays, including the formatting service it
''' uses.
''' </summary>
Public Class PaymentViewModel
    Public Property FormattingService As IFormattingService
    Public Property AmountToCharge As Long
    Public Property ValidationErrorMessage As String
    Public Property FieldMetadata As FieldMetadata(Of PaymentFields)
    Public Property CanSaveCardToWallet As Boolean
    Public Property SecureRedirectData As Dictionary(Of String, String)

    ''' <summary>
    ''' Yields "01" through "12": each month number is left-padded with zeros to two characters.
    ''' </summary>
    Public Shared Function GetMonthsOfTheYear() As IEnumerable(Of String)
        Return Enumerable.Range(1, 12).Select(Function(m) m.ToString().PadLeft(2, "0"c))
    End Function

End Class

Public Class PaymentUtilities
    ''' <summary>
    ''' Precedence here is declined, then duplicate, then post-charge versus pre-charge. The
    ''' declined message is inserted into the localised declined text.
    ''' </summary>
    Public Shared Function GetPaymentErrorTextFromResult(paymentResult As OrderPaymentResult) As String
        If paymentResult.PaymentDeclined Then
            Return String.Format(Vista.Connect.Localisation.Payment.PaymentDeclined, paymentResult.PaymentDeclinedMessage)
        End If
        If paymentResult.IsDuplicatePaymentError Then
            Return Vista.Connect.Localisation.Payment.DuplicatePaymentDetectedError
        End If

        Return If(paymentResult.IsPostChargeError, Vista.Connect.Localisation.Payment.PostChargeError, Vista.Connect.Localisation.Payment.PreChargeError)
    End Function
End Class
