Imports System.Configuration
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Data
Imports InternetTicketing.Domain
Imports Ninject
Imports InternetTicketing.Domain.Services
Imports InternetTicketing.Infrastructure.Security
Imports InternetTicketing.Infrastructure.Routing
Imports Vista.Connect.Loyalty
Imports Vista.Connect
Imports Vista.Connect.Configuration
Imports Vista.Connect.Configuration.Cinema
Imports Vista.Connect.Email
Imports Vista.Connect.Repositories
Imports Vista.Connect.TranslationLoaders
Imports Vista.Connect.Services
Imports Vista.Payments.Web
Imports Vista.Web
Imports Vista.Web.Repository

Partial Public Class visWebPaymentFinish
  Inherits System.Web.UI.Page

  ''' <summary>
  ''' Passed as the source name to every LogTrace call, so trace entries from this page can be told
  ''' apart from those of other pages.
  ''' </summary>
  Const className As String = "visWebPaymentFinish"
  ''' <summary>
  ''' Each dependency field is resolved from the Ninject kernel when the page object is constructed,
  ''' before Page_Load runs. ASP.NET builds a new page object for every request, so no request
  ''' shares these instances through the page.
  ''' </summary>
  Dim _logger As ILogger = DependencyModule.Kernel.Get(Of ILogger)()

  Dim _orderRepository As IOrderRepository = DependencyModule.Kernel.Get(Of IOrderRepository)()
  Dim _orderTicketRepository As IOrderTicketRepository = DependencyModule.Kernel.Get(Of IOrderTicketRepository)()
  Dim _orderConcessionRepository As IOrderConcessionRepository = DependencyModule.Kernel.Get(Of IOrderConcessionRepository)()
  Dim _orderDeliveryRepository As IOrderDeliveryRepository = DependencyModule.Kernel.Get(Of IOrderDeliveryRepository)()
  Dim _orderWebPaymentDataRepo As IOrderWebPaymentDataRepository = DependencyModule.Kernel.Get(Of IOrderWebPaymentDataRepository)()
  Dim _orderPrintStreamRepository As IOrderPrintStreamRepository = DependencyModule.Kernel.Get(Of IOrderPrintStreamRepository)()
  Dim _loyaltyMemberSessionRepository As ILoyaltyMemberSessionRepository = DependencyModule.Kernel.Get(Of ILoyaltyMemberSessionRepository)()
  Dim _formsAuthentication As IFormsAuthentication = DependencyModule.Kernel.Get(Of IFormsAuthentication)()
  Dim _webPaymentConfigRepo As IWebPaymentConfigRepository = DependencyModule.Kernel.Get(Of IWebPaymentConfigRepository)()
  Dim _configurationService As IConfigurationService = DependencyModule.Kernel.Get(Of IConfigurationService)()
  Dim _clientConfigurationService As IInternetTicketingConfigurationService = DependencyModule.Kernel.Get(Of IInternetTicketingConfigurationService)()
  Dim _formattingService As IFormattingService = DependencyModule.Kernel.Get(Of IFormattingService)()
  Dim _userSessionService As IUserSessionService = DependencyModule.Kernel.Get(Of IUserSessionService)()
  Dim _userLanguageService As IUserLanguageService = DependencyModule.Kernel.Get(Of IUserLanguageService)()
  Dim _cinemaService As ICinemaService = DependencyModule.Kernel.Get(Of ICinemaService)()
  Dim _orderEmailService As IOrderEmailService = DependencyModule.Kernel.Get(Of IOrderEmailService)()
  Dim _attributeService As IAttributeService = DependencyModule.Kernel.Get(Of IAttributeService)()
  Dim _passManagementService As Vista.PassManagement.Service = DependencyModule.Kernel.Get(Of Vista.PassManagement.Service)()
  Dim _passGenerationService As PassGenerationService = DependencyModule.Kernel.Get(Of PassGenerationService)()
  Dim _sessionRepository as ISessionRepository = DependencyModule.Kernel.Get(Of ISessionRepository)()
  Dim _authenticationService As IAuthenticationService = DependencyModule.Kernel.Get(Of IAuthenticationService)()
  Dim _orderService As IOrderService = DependencyModule.Kernel.Get(Of IOrderService)()
  Dim _printAtHomeSettings As IPrintAtHomeSettings = DependencyModule.Kernel.Get(Of IPrintAtHomeSettings)()
  Dim _cinemaPaymentSettings As ICinemaPaymentSettings = DependencyModule.Kernel.Get(Of ICinemaPaymentSettings)()
  Dim _clientApplicationIdentifiers As IClientApplicationIdentifiers = DependencyModule.Kernel.Get(Of IClientApplicationIdentifiers)()
  Dim _cinemaDisplaySettings As ICinemaDisplaySettings = DependencyModule.Kernel.Get(Of ICinemaDisplaySettings)()
  Dim _cinemaTranslationsLoader As IEntityTranslationsLoader(Of Vista.Connect.Cinema) = DependencyModule.Kernel.Get(Of IEntityTranslationsLoader(Of Vista.Connect.Cinema))()
  Dim _orderTranslationsLoader As IEntityTranslationsLoader(Of Vista.Connect.Order) = DependencyModule.Kernel.Get(Of IEntityTranslationsLoader(Of Vista.Connect.Order))()
  Dim _attributeTranslationsLoader As IEntityTranslationsLoader(Of Vista.Connect.Attribute) = DependencyModule.Kernel.Get(Of IEntityTranslationsLoader(Of Vista.Connect.Attribute))()
  Dim _orderTicketService As IOrderTicketService = DependencyModule.Kernel.Get(Of IOrderTicketService)()
  ''' <summary>
  ''' Lists every known language. CompletePayment searches it by file name to find the IETF tag sent
  ''' with the payment completion request.
  ''' </summary>
  Private ReadOnly _languageRepository As IGetAllRepository(Of Vista.Connect.Language) = DependencyModule.Kernel.Get(Of IGetAllRepository(Of Vista.Connect.Language))()
  Private ReadOnly _cinemaOperatorRepository As ICinemaOperatorRepository = DependencyModule.Kernel.Get(Of ICinemaOperatorRepository)()

  ''' <summary>
  ''' Application ID that every ClientErrorMgr call on this page reports against. It is set in
  ''' InitClassLevelVariables, so errors logged before that call carry an empty ID.
  ''' </summary>
  Dim mstrConfigUtilAppID As String
  ''' <summary>
  ''' Legacy order object, filled by GetOrder. StoreOrderInfoBeforeOrderCompleted, CompletePayment,
  ''' RedirectToLoyaltyHomePage and LogPostChargeError all read or change it, so GetOrder must have
  ''' run first on both request paths.
  ''' </summary>
  Dim mobjOrder As Vista.Connect.WebClient.Order
  ''' <summary>
  ''' Set by any failing step of the normal path or by the outer Catch. When it is True at the end
  ''' of Page_Load, the Finally block logs the order and sends the customer to the error page.
  ''' </summary>
  Dim mblnError As Boolean
  ''' <summary>
  ''' Always ends up as "1" or "2" after InitClassLevelVariables. It is added to every redirect and
  ''' post-back URL so that the next page keeps the same language.
  ''' </summary>
  Dim mstrCurrentLang As String
  Dim mblnLoyaltyActive As Boolean
  Dim mstrUserId As String
  Dim mstrBookingNo As String
  Dim mstrBookingId As String
  Dim mstrTransNo As String
  ''' <summary>
  ''' Holds the transaction number after it goes through visUtilities.InvokeNum with "SET_NUM". It
  ''' is set only near the end of StoreOrderInfoBeforeOrderCompleted, so it is still empty when that
  ''' method checks it earlier.
  ''' </summary>
  Dim mstrTransNoEnc As String
  ''' <summary>
  ''' Booking number after visUtilities.InvokeNum with "SET_NUM". It is written into the
  ''' confirmation page post and its URL, and it is set either by StoreOrderInfoBeforeOrderCompleted
  ''' or by RedirectToNextPage.
  ''' </summary>
  Dim mstrBookingNoEnc As String
  Dim mstrCinemaId As String
  Dim mstrCinemaName As String
  Dim mintOrderInCents As Integer
  Dim mstrOrderTotal As String
  Dim mstrMovieName As String
  Dim mstrSessionDate As String
  Dim mstrSessionTime As String
  ''' <summary>
  ''' These three start as empty strings rather than Nothing, so string checks on them behave the
  ''' same whether or not the order details lookup filled them.
  ''' </summary>
  Dim mstrTicketInfo As String = ""
  Dim mstrTicketVouchersUsed As String = ""
  Dim mstrConcessionInfo As String = ""
  Dim mblnPrintAtHome As Boolean
  Dim mstrCinEmailDisplayName As String
  Dim mstrCinEmailFromAddress As String
  Dim mstrCinEmailCopyAddress As String
  Dim mstrEmail As String
  Dim mstrCustName As String
  Dim mstrCustPhone As String
  Dim mstrCustMobileMake As String
  Dim mstrCustMobileModel As String
  Dim mstrCardType As String
  Dim mstrBankService As String
  Dim mstrPhoneNumberSMS As String
  Dim mstrBarcodeBookingNum As String
  Dim mstrSessionMovieName As String
  Dim mstrSessionCinemaName As String
  Dim mdtmSessionDateTime As Date
  Dim mstrSMSBodyText As String
  ''' <summary>
  ''' "Y" or "N" after the external payment path, or whatever SendSMSTicket returned on the normal
  ''' path. It is posted on only when a barcode provider DLL is configured.
  ''' </summary>
  Dim mstrSMSSuccess As String
  Dim mstrSendSMS As String
  Dim mstrLoyaltyCardNumber As String
  ''' <summary>
  ''' Pipe-separated loyalty balances, each written as name, balance before payment and balance
  ''' after payment. For example, "Points|120|95|Bonus|0|5" means Points went from 120 to 95, and
  ''' Bonus had no balance recorded before payment and ended at 5.
  ''' </summary>
  Dim mstrLoyaltyPointsBalances As String
  ''' <summary>
  ''' "Y" when a loyalty call hit LTY_LOCAL_TIMEOUT, otherwise empty or "N". It is posted to the
  ''' confirmation page so that page can show a timeout message.
  ''' </summary>
  Dim mstrLoyaltyTimeout As String
  Dim mstrGatewayRef As String
  ''' <summary>
  ''' Compared to "Y" without regard to case by WebPaymentSucceeded. Any other value, including
  ''' empty, sends the customer to visPaymentError.aspx.
  ''' </summary>
  Dim mstrWebPay As String
  ''' <summary>
  ''' Defaults to "N" when the request gives no value. "Y" (any case) means the order is already in
  ''' the history tables, so the page only reloads display details and posts to the confirmation
  ''' page.
  ''' </summary>
  Dim mstrSkipProcessing As String
  Dim mstrCardNumber As String
  Dim mstrCardExpiryMonth As String
  Dim mstrCardExpiryYear As String
  Dim mintLoyaltyConnTimeout As Integer
  ''' <summary>
  ''' Number of decimal places used by FormatNumber for every loyalty balance that goes into
  ''' mstrLoyaltyPointsBalances.
  ''' </summary>
  Dim mintPointsDecimals As Integer
  Dim mstrCardDetailsInVista As String
  ''' <summary>
  ''' Per-cinema settings from GetPaymentFinishConfigSettings. The keys read are ENABLE_P@H,
  ''' EMAIL_SENDER_ADDR, EMAIL_SENDER_NAME, EMAIL_COPY_ADDR, P@H_TEMPLATE and CLIENT_CODE.
  ''' </summary>
  Dim mhshPaymentFinishConfig As Hashtable
  Dim mstrCardHash As String
  ''' <summary>
  ''' True when the legacy order has no sessions, as decided by IsOnlineShopOrder. CompletePayment
  ''' uses it to choose which confirmation email service to call.
  ''' </summary>
  Dim _isOnlineShopOrder As Boolean
  ''' <summary>
  ''' "Y"/"N" result of the confirmation email. PostToConfirmationPage treats an empty value as "Y".
  ''' </summary>
  Dim mstrEmailSuccess As String

  ''' <summary>
  ''' Return code of ValidateLoyaltyMember that this page treats as a loyalty connection timeout.
  ''' When it comes back, mstrLoyaltyTimeout is set to "Y" instead of the balances being recorded.
  ''' </summary>
  Const LTY_LOCAL_TIMEOUT As Integer = -25

  ''' <summary>
  ''' Handles two kinds of request. If a "token" query key is present, the callback is handed to
  ''' PaymentFinishService. Otherwise the browser's post from the payment page is checked and the
  ''' Vista payment completion is run here. Every failure on the normal path ends in the Finally
  ''' block's redirect to the error page.
  ''' </summary>
  Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    Dim paymentToken As String = Nothing
    Try
      ' Must come first: language, the request values and the loyalty settings read here are used
      ' by every later step, including the error redirect in Finally.
      InitClassLevelVariables()

      RefreshSessionID()

      If IsWebVPMRequest() Then
        ' WebVPM request is from NetAxcept servers and does not have access to or maintain the correct
        ' session ID.  This call maps a new session ID from the NetAxcept token before processing
        ' of the webpayment callback request, as well as the order cleanup service call.
        paymentToken = GetWebVPMPaymentToken()

        ' This client is disposed only at the end of this branch, after RedirectToNextPage has
        ' run.
        Dim dataServiceClient As Vista.Connect.WebClient.DataServices = visUtilities.GetDataServices()

        Dim paymentFinishService As New PaymentFinishService(_cinemaService,
                                                             _clientConfigurationService,
                                                             _configurationService,
                                                             _orderRepository,
                                                             _orderWebPaymentDataRepo,
                                                             _webPaymentConfigRepo,
                                                             _formattingService,
                                                             _orderEmailService,
                                                             _logger,
                                                             _printAtHomeSettings,
                                                             _clientApplicationIdentifiers,
                                                             _cinemaPaymentSettings)

        ' The callback carries the customer's original session ID in the "userId" query value.
        ' Setting it on the user session service makes later service calls resolve the same order.
        Dim originalUserSessionId As String = GetUserSessionIdFromQueryString()

        _userSessionService.SetUserSessionId(originalUserSessionId)

        ' The Connect order has its tickets, concessions, deliveries and loyalty member loaded
        ' before its cinema is looked up and the order is passed to the completion service.
        Dim externalPaymentOrder As Order = GetEntireConnectOrder(originalUserSessionId)
        Dim cinema As Vista.Connect.Cinema = _cinemaService.GetById(externalPaymentOrder.CinemaId)

        ' Create the legacy VB order object for transition purposes
        ' The ConnectionPoint-based order object will be converted over time in follow-up sprints
        InitPaymentFinishService(paymentFinishService)
        ' Fills mobjOrder with the legacy order. CompleteTransactionFromExternalPayment receives
        ' it together with the Connect order.
        GetOrder(originalUserSessionId)

        Dim webVpmFailsafeCallback As Boolean = IsWebVPMFailsafeNotification()

        ' The service does the payment completion for the callback. The app setting for loyalty
        ' points decimals is passed as a raw string, unlike InitClassLevelVariables, which
        ' converts it.
        Dim completeTransFromExternalPaymentResult As CompleteTransFromExternalPaymentResult =
          paymentFinishService.CompleteTransactionFromExternalPayment(
            originalUserSessionId,
            paymentToken,
            webVpmFailsafeCallback,
            externalPaymentOrder,
            mobjOrder,
            cinema,
            ConfigurationManager.AppSettings("LoyaltyPointsDecimals"))

        ' Return early if WebVPM is just ack'ing a notification and not waiting for a response.
        If webVpmFailsafeCallback Then
          ' A failsafe notification has no browser waiting for it, so the request ends here
          ' without any redirect. CompleteRequest skips the rest of the ASP.NET pipeline.
          Context.ApplicationInstance.CompleteRequest()
          Return
        End If

        _isOnlineShopOrder = externalPaymentOrder.IsOnlineShopOrder

        ' Chooses the error page, the loyalty home page or a post to the confirmation page, based
        ' on the service result and the order's purchase type.
        RedirectToNextPage(externalPaymentOrder, completeTransFromExternalPaymentResult)

        dataServiceClient.Dispose()

        ' Return stops the browser-post logic below from running against this callback request.
        Return
      End If

      ' Normal path: the browser posted here from the payment page, so the current user session
      ' identifies the order.
      Dim currentUserSessionId As String = _userSessionService.GetUserSessionId()

      _logger.LogTrace(className, "PageLoad", $"Completing payment for user session {currentUserSessionId}")

      GetOrder(currentUserSessionId)

      ' The order was already completed and moved to history by an earlier request. Only display
      ' details are reloaded, and no payment is completed a second time.
      If OrderHasMovedToHistoryTable() Then
        StoreOrderInfoBeforeOrderCompleted(OrderHasMovedToHistoryTable:=True)
        PostToConfirmationPage()
        Return
      End If

      ' Redirect with False does not end the response, so the Return is needed to keep the rest of
      ' the completion from running after a failed payment.
      If Not WebPaymentSucceeded() Then
        Response.Redirect($"visPaymentError.aspx?visLang={mstrCurrentLang}", False)
        Return
      End If

      ' Fills cinema ID, email and SMS phone from the legacy order only when the request did not
      ' supply them, so values posted by the payment page win.
      LoadOrderInfoNotReturnedByConnector()

      ' Throws when the referrer is not one of the configured result pages. The outer Catch then
      ' marks the error and the Finally block redirects to the error page.
      EnsureUrlReferrerIsInTrustedList()

      ' Loads card, customer, booking and cinema settings into the page fields. CompletePayment
      ' and PostToConfirmationPage depend on them, so a failure here stops the completion.
      If Not StoreOrderInfoBeforeOrderCompleted() Then
        mblnError = True
        Return
      End If

      ' Move call to reload the order at the connection beginning, which is where the 'transaction' really starts.
      ' This gets a new copy of the order for the next steps so that we don't have multiple copies of the order get-ing loaded.
      ' We use the Connect Order object loaded here for all subsequent calls as well as the Load call on the next visLoyaltySummary.aspx page.
      Dim order As Order = GetEntireConnectOrder(mobjOrder.UserId)

      ' Any False result, including one caused by an exception swallowed inside CompletePayment,
      ' leads to the error redirect in Finally.
      If Not CompletePayment(order) Then
        mblnError = True
        Return
      End If

      ' Registration and basket loyalty purchases go to the loyalty portal. All other purchase
      ' types get the booking confirmation page.
      Select Case _orderService.GetOrderPurchaseType(order)
        Case OrderPurchaseType.Registration,
          OrderPurchaseType.BasketLoyalty

          _logger.LogTrace(className,
                           "Load",
                           $"Redirecting to loyalty home page for Order {order.UserSessionId}, Booking {mstrBookingNo}")
          RedirectToLoyaltyHomePage()
        Case Else
          _logger.LogTrace(className,
                           "Load",
                           $"Redirecting to confirmation page for Order {order.UserSessionId}, Booking {mstrBookingNo}")
          PostToConfirmationPage()
      End Select

    Catch ex As Exception
      ' Both messages are logged before mblnError is set. The second one ties the failure to the
      ' booking number, the payment token (empty on the normal path) and the user session.
      LogErrorMessage("Unexpected Error: " & ex.ToString(), "Page_Load")
      LogErrorMessage(
        $"Unexpected error on Web Payment Finish. Booking Number - {mstrBookingNo}, Token - {paymentToken}, UserSessionId - {visUtilities.GetUserSessionID(Context)}. Check the norraNix_PostChargeLog for details about the cancelled order.",
        "Page_Load")
      mblnError = True
    Finally
      ' Runs after both successful and failed paths. Only a set error flag sends the customer to
      ' visError.aspx, after the order details have been logged.
      If mblnError Then

        ' Logs the legacy order in detail. If mobjOrder was never loaded, it logs only that the
        ' order object is null.
        LogPostChargeError()

        LogErrorMessage("Error on Web Payment Finish. Redirecting to visError.aspx", "Page_Load")

        ' The AltMessage value picks the message the error page shows for a failure that happens
        ' after the customer has paid.
        Response.Redirect("visError.aspx?visLang=" & mstrCurrentLang & "&AltMessage=ExPaymentCinema", False)
      End If
    End Try

  End Sub

  ''' <summary>
  ''' Loads the Connect order for a user session along with its tickets, concessions, deliveries and
  ''' loyalty member. Each repository call fills in part of the same order object. The loyalty
  ''' member is resolved from the forms authentication context for that session.
  ''' </summary>
  Private Function GetEntireConnectOrder(userSessionId As String) As Order
    Dim order As Order = _orderRepository.GetByUserSessionId(userSessionId)

    _orderTicketRepository.LoadTicketsForOrder(order)
    _orderConcessionRepository.LoadConcessionsForOrder(order)
    _orderDeliveryRepository.LoadDeliveriesForOrder(order)

    Dim loyaltyMemberContext As Vista.Connect.Loyalty.ILoyaltyMemberContext = _formsAuthentication.GetLoyaltyMemberContext(userSessionId)
    _loyaltyMemberSessionRepository.LoadLoyaltyMemberForOrder(order, loyaltyMemberContext)

    Return order
  End Function

  ''' <summary>
  ''' Turns the external payment result into the next page. A failed payment gets the generic
  ''' payment error page and loyalty purchases get the loyalty home page. Anything else copies
  ''' result values into the page fields and posts to the confirmation page.
  ''' </summary>
  Private Sub RedirectToNextPage(orderState As Order, result As CompleteTransFromExternalPaymentResult)
    Dim purchaseType As OrderPurchaseType = _orderService.GetOrderPurchaseType(orderState)

    ' PaymentSucceeded is checked before the purchase type, so a failed loyalty registration still
    ' goes to the payment error page.
    If Not result.PaymentSucceeded Then
      Dim paymentErrorUrl = TicketingUrls.GetPaymentErrorUrl(PaymentErrorMessages.Unspecified,
                                                             _userLanguageService.IsPrimaryLang)
      Response.Redirect(paymentErrorUrl, False)
      Return
    End If

    Select Case purchaseType
      Case OrderPurchaseType.BasketLoyalty,
        OrderPurchaseType.Registration

        RedirectToLoyaltyHomePage()
        Return
    End Select

    ' These fields feed PostToConfirmationPage. On this path they come from the service result
    ' rather than from StoreOrderInfoBeforeOrderCompleted.
    mstrCinemaId = result.CinemaId

    mstrBookingNoEnc = GetEncryptedBookingNum(result.VistaBookingNumber)
    mstrLoyaltyPointsBalances = result.LoyaltyPointsBalances
    mstrLoyaltyTimeout = If(result.HasLoyaltyTimedOut, "Y", "N")
    mstrSMSSuccess = If(result.ConfirmationSMSSucceeded, "Y", "N")
    ' Shop orders are reported as emailed even when the result says no email was sent, unless they
    ' are loyalty activation purchases. For example, a shop order with ConfirmationEmailSent False
    ' gives "Y", and a loyalty activation purchase with no email sent gives "N".
    mstrEmailSuccess = If(result.ConfirmationEmailSent Or (orderState.IsOnlineShopOrder And (Not orderState.IsLoyaltyActivationPurchase)), "Y", "N")

    ' The session entry is always either set or cleared, so a value from an earlier order in the
    ' same session is not shown with this one.
    If Not String.IsNullOrEmpty(result.BankDisplayDataXml) Then
      Session("BankDisplayDataXml") = result.BankDisplayDataXml
    Else
      Session("BankDisplayDataXml") = Nothing
    End If

    PostToConfirmationPage()
  End Sub

  Private Function GetUserSessionIdFromQueryString() As String
    Return Request.QueryString("userId")
  End Function

  ''' <summary>
  ''' Gives the service the language, the loyalty sign-in method and the shared send-SMS,
  ''' order-details and gift-store email routines. The service calls back into these while
  ''' completing the order, so this must run before CompleteTransactionFromExternalPayment.
  ''' </summary>
  Private Sub InitPaymentFinishService(paymentFinishService As PaymentFinishService)

    paymentFinishService.LoyaltyPurchaseSignInMethod = visUtilities.GetLoyaltyPurchaseSignInMethod()
    paymentFinishService.IsPrimaryLang = _userLanguageService.IsPrimaryLang()
    paymentFinishService.SendSMSTicketFunc = AddressOf visPaymentFinishCommon.SendSMSTicket
    paymentFinishService.GetPaymentFinishOrderDetailsFunc = AddressOf visPaymentFinishCommon.GetPaymentFinishOrderDetails
    paymentFinishService.SendGiftStoreConfirmationEmailFunc = AddressOf visPaymentFinishCommon.SendGiftStoreConfirmationEmail
    ' The shop email subject is read from the visShopConfirmation text in the current language,
    ' with an empty default.
    paymentFinishService.OnlineShopConfirmationEmailSubject = visUtilities.ReadText("visShopConfirmation",
                                                                                    mstrCurrentLang,
                                                                                    "txtEmail_Subject",
                                                                                    "")

  End Sub

  ''' <summary>
  ''' Passes the integer booking number through visUtilities.InvokeNum with "SET_NUM" to get the
  ''' string form used in confirmation URLs and posts.
  ''' </summary>
  Private Shared Function GetEncryptedBookingNum(vistaBookingNumber As Integer) As String
    Return visUtilities.InvokeNum("SET_NUM", vistaBookingNumber.ToString)
  End Function

  Private Function OrderHasMovedToHistoryTable() As Boolean
    Return UCase(mstrSkipProcessing) = "Y"
  End Function

  ''' <summary>
  ''' Falls back to the legacy order's cinema, email and mobile phone when InitClassLevelVariables
  ''' found no request value for them.
  ''' </summary>
  Private Sub LoadOrderInfoNotReturnedByConnector()
    If String.IsNullOrEmpty(mstrCinemaId) Then
      mstrCinemaId = mobjOrder.CinemaID
    End If

    If String.IsNullOrEmpty(mstrEmail) Then
      mstrEmail = mobjOrder.CustomerEmail
    End If

    If String.IsNullOrEmpty(mstrPhoneNumberSMS) Then
      mstrPhoneNumberSMS = mobjOrder.CustomerMobilePhone
    End If
  End Sub

  ''' <summary>
  ''' Used after a loyalty registration or basket loyalty purchase. If the account still needs
  ''' activation, an activation code is created and the activation page is shown. Otherwise the
  ''' member is signed in when validation succeeds, and is sent to the loyalty home page either way.
  ''' </summary>
  Private Sub RedirectToLoyaltyHomePage()

    ' Validation uses the member and club IDs held on the legacy order's loyalty data.
    Dim validateCredentialsResponse = _authenticationService.ValidateCredentials(New InternetTicketing.Domain.Services.Requests.Authentication.ValidateCredentialsRequest() With {.MemberId = mobjOrder.LoyaltyMemberData.MemberID,
                                                                                                                                                        .ClubId = mobjOrder.LoyaltyMemberData.ClubID})
    Dim url As String
    If validateCredentialsResponse.AccountRequiresActivation Then
      Dim activationCode = visLoyaltyUtility.GetLoyaltyActivationCode()

      ' Ensure a loyalty activation code is set against the member
      With visUtilities.GetDataServices()
        ' Records the new activation code against the member before redirecting to the activation
        ' page.
        .CreateLoyaltyMemberActivation(mobjOrder.LoyaltyMemberData.MemberID, False, activationCode, "")
        .Dispose()
      End With

      url = BrowsingUrls.GetLoyaltyActivationRequiredPageUrl()
    Else


      If mobjOrder Is Nothing Then
        LogErrorMessage("Order object is null", "RedirectToLoyaltyHomePage")
      ElseIf mobjOrder.LoyaltyMemberData Is Nothing Then
        LogErrorMessage("LoyaltyMemberData object is null", "RedirectToLoyaltyHomePage")
      End If

      ' A failed validation is logged but still leads to the home page redirect below, only
      ' without sign-in.
      If Not validateCredentialsResponse.ValidationSuccessful Then
        LogErrorMessage("Failed to validate member for auto sign in.", "RedirectToLoyaltyHomePage")
      End If

      ' This sign-in means the member arrives at the loyalty home page already logged in.
      If validateCredentialsResponse.ValidationSuccessful And Not validateCredentialsResponse.AccountRequiresActivation Then
        ' Sign the user into the Loyalty Portal auto sign in
        _authenticationService.SignIn(New InternetTicketing.Domain.Services.Requests.Authentication.SignInRequest() With {.ValidatedMember = validateCredentialsResponse.ValidatedMember,
                                                                                                 .SessionExpiryDate = validateCredentialsResponse.ValidatedMemberSessionExpiryDate})
      End If
      ' The home page URL depends on whether the order was a loyalty membership purchase.
      url = BrowsingUrls.GetLoyaltyHomePageUrl(mobjOrder.IsLoyaltyMembershipPurchase, True)
    End If

    Response.Redirect(url, False)

    ' Because the redirect above passes False, CompleteRequest is what stops the rest of the
    ' pipeline from running for this request.
    Context.ApplicationInstance.CompleteRequest()
  End Sub

  ''' <summary>
  ''' The payment service client decides from the incoming request whether this is a failsafe
  ''' notification, which needs no browser response.
  ''' </summary>
  Private Function IsWebVPMFailsafeNotification() As Boolean

    Return WebVPMServiceClient.IsRequestFailsafeNotification(Request)

  End Function

  ''' <summary>
  ''' Adds the calling method's name on a second line, so entries from this page can be traced to
  ''' the method that logged them.
  ''' </summary>
  Private Sub LogErrorMessage(ByVal message As String,
                              ByVal method As String)
    _logger.LogMessage(message & Environment.NewLine & "visWebPaymentFinish - " & method)
  End Sub

  Private Function GetWebVPMPaymentToken() As String

    Return Request.QueryString("token")

  End Function

  Private Function WebPaymentSucceeded() As Boolean

    Return UCase(mstrWebPay) = "Y"

  End Function

  ''' <summary>
  ''' Only the presence of the "token" key is checked. An empty token value still takes the callback
  ''' path.
  ''' </summary>
  Private Function IsWebVPMRequest() As Boolean

    Return Request.QueryString.AllKeys.Contains("token")

  End Function

  ''' <summary>
  ''' Reads configuration and request values into the page fields. Each request value is looked up
  ''' in Request first (query string, form, cookies, then server variables), then in Context.Items,
  ''' then a default is used.
  ''' </summary>
  Private Sub InitClassLevelVariables()

    mstrConfigUtilAppID = InternetTicketingApplication.DatabaseAppId

    mintLoyaltyConnTimeout = _clientConfigurationService.LoyaltyTimeoutInSeconds

    Try
      ' An app setting that cannot convert to Integer throws, and the catch falls back to 0
      ' decimal places.
      mintPointsDecimals = ConfigurationManager.AppSettings("LoyaltyPointsDecimals")
    Catch ex As Exception
      mintPointsDecimals = 0
    End Try

    mblnLoyaltyActive = _configurationService.HasLoyaltyIntegration

    'Language check
    Try
      mstrCurrentLang = visUtilities.Nz(Request("visLang"), visUtilities.Nz(Context.Items("visLang"), ""))

      ' Any value other than "1" or "2" is replaced by "1". For example, visLang=3 or a missing
      ' value both give "1".
      If String.IsNullOrEmpty(mstrCurrentLang) OrElse
        (mstrCurrentLang <> "1" And mstrCurrentLang <> "2") Then
        mstrCurrentLang = "1"
      End If

    Catch
      mstrCurrentLang = "1"
    End Try

    mstrUserId = visUtilities.Nz(Request("visUserID"), visUtilities.Nz(Context.Items("visUserID"), ""))
    mstrCardType = visUtilities.Nz(Request("visCardType"), visUtilities.Nz(Context.Items("visCardType"), ""))
    mstrBankService = visUtilities.Nz(Request("visBankService"), visUtilities.Nz(Context.Items("visBankService"), ""))
    mstrWebPay = visUtilities.Nz(Request("visWebPay"), visUtilities.Nz(Context.Items("visWebPay"), ""))
    ' visSkipProcessing is the only value with a non-empty default ("N"), so
    ' OrderHasMovedToHistoryTable is False unless a caller asks for it.
    mstrSkipProcessing = visUtilities.Nz(Request("visSkipProcessing"), visUtilities.Nz(Context.Items("visSkipProcessing"), "N"))
    mstrCinemaId = visUtilities.Nz(Request("visCinemaID"), visUtilities.Nz(Context.Items("visCinemaID"), ""))
    mstrTransNo = visUtilities.Nz(Request("visTransNo"), visUtilities.Nz(Context.Items("visTransNo"), ""))
    mstrEmail = visUtilities.Nz(Request("visEmail"), visUtilities.Nz(Context.Items("visEmail"), ""))
    mstrCustName = visUtilities.Nz(Request("visName"), visUtilities.Nz(Context.Items("visName"), ""))
    mstrCustPhone = visUtilities.Nz(Request("visPhone"), visUtilities.Nz(Context.Items("visPhone"), ""))
    mstrCustMobileMake = visUtilities.Nz(Request("visMobileMake"), visUtilities.Nz(Context.Items("visMobileMake"), ""))
    mstrCustMobileModel = visUtilities.Nz(Request("visMobileModel"), visUtilities.Nz(Context.Items("visMobileModel"), ""))
    mstrLoyaltyCardNumber = visUtilities.Nz(Request("visLoyaltyCard"), visUtilities.Nz(Context.Items("visLoyaltyCard"), ""))
    mstrSendSMS = visUtilities.Nz(Request("visSendSMS"), visUtilities.Nz(Context.Items("visSendSMS"), ""))
    mstrGatewayRef = visUtilities.Nz(Request("visGatewayRef"), visUtilities.Nz(Context.Items("visGatewayRef"), ""))
  End Sub

  Private Sub RefreshSessionID()

    Dim strUserSessionId As String = ""

    'Front end users have more than one session and they are tracked by their own user id within this app.
    If mstrUserId = "" Then
      strUserSessionId = _userSessionService.GetUserSessionId
    Else
      strUserSessionId = mstrUserId
    End If

  End Sub

  ''' <summary>
  ''' Loads the legacy order for a session into mobjOrder. Failures are reported through
  ''' ClientErrorMgr and a False result rather than thrown, so an empty session ID ends up logged
  ''' the same way as a load error.
  ''' </summary>
  Private Function GetOrder(ByVal userSessionId As String) As Boolean
    Dim blnError As Boolean
    Dim strErrorMessage As String
    Try

      If userSessionId = "" Then
        Throw New ApplicationException("User Session ID cannot be resolved, therefore could not load the order for this customer as could not uniquely identify them.")
      End If

      ' Use the userSessionId value retrieved above to load a vb order object.
      ' This object will be passed on down into the next call to complete the Vista transaction.
      mobjOrder = visUtilities.GetOrder(userSessionId, strErrorMessage)

      ' A load counts as good only when an order came back and the error message is exactly "OK".
      If mobjOrder Is Nothing Or strErrorMessage <> "OK" Then
        WebClient.DataServices.ClientErrorMgr(-1, "Could not get order. Maybe a problem connecting to or querying the VISTAIT database.", "visWebPaymentFinish - GetOrder", mstrConfigUtilAppID)
        blnError = True
        Exit Try
      End If

    Catch ex As Exception
      WebClient.DataServices.ClientErrorMgr(-1, ex.Message.ToString, "visWebPaymentFinish - GetOrder", mstrConfigUtilAppID)
      blnError = True
    Finally
      ' The return value is set in Finally, so it is still set on the Exit Try path.
      If blnError Then
        GetOrder = False
      Else
        GetOrder = True
      End If
    End Try
  End Function

  ''' <summary>
  ''' Confirms that the browser post came from a result page listed in the pay type service settings
  ''' for this card type, bank service and cinema. Any failure throws an ApplicationException for
  ''' Page_Load to catch.
  ''' </summary>
  Private Sub EnsureUrlReferrerIsInTrustedList()

    ' When Context.Handler is set, the check is skipped altogether.
    If Not Context.Handler Is Nothing Then
      Return 'meaning the test mode with postback is true, therefore skipping the test
    End If

    ' Both card type and bank service are needed to look up the pay type settings, so a missing
    ' value fails before any database call.
    If mstrCardType = "" Or mstrBankService = "" Then
      Throw New ApplicationException("Card type or bank service missing from post details")
    Else
      Dim drPostData As DataRow
      Dim dsPayTypeServiceSettings As DataSet
      With visUtilities.GetDataServices()
        ' Only the first settings row is used. An empty table throws here and the request fails
        ' like any other referrer failure.
        dsPayTypeServiceSettings = .GetPayTypeServiceSettings(mstrCardType, mstrBankService, mstrCinemaId, "")
        drPostData = dsPayTypeServiceSettings.Tables(0).Rows(0)
        .Dispose()
      End With
      ' Also records whether card details are held in the system, defaulting to "N". This is read
      ' from the same settings row.
      mstrCardDetailsInVista = visUtilities.Nz(drPostData("WebPay_strCardDetailsInVista"), "N")
      Dim vaueResultPages As Object = visUtilities.Nz(drPostData("WebPay_strResultPages"), "")
      If vaueResultPages = "" Then
        Throw New ApplicationException("Web Payment Config has not been correctly setup. Results page needs to be specified to validate that the order has been completed.")
      End If
      ' Matching is a case-insensitive substring test of the referrer path against each
      ' semicolon-separated entry. For example, entries "Receipt.aspx; Done.aspx" accept a
      ' referrer path of "/pay/receipt.aspx". A request without a referrer throws at this line.
      Dim lcAbsolutePath As String = LCase(Context.Request.UrlReferrer.AbsolutePath)
      For Each resultpage As String In vaueResultPages.Split(";")
        If (lcAbsolutePath.Contains(Trim(LCase(resultpage)))) Then
          'all is well, the post was made from the page specified in Web Pay Config
          Return
        End If
      Next
      'same securing measure as in visWebPayment.aspx
      Throw New ApplicationException("An attempt to access this page has been made from a location not listed in Web Payment Config. Possible tampering")
    End If

  End Sub

  ''' <summary>
  ''' Writes one log line for each piece of order, element, session and ticket detail from
  ''' mobjOrder. It is used only from the Finally block of Page_Load.
  ''' </summary>
  Private Sub LogPostChargeError()
    ' Try to log a lot of the available order info for debugging order errors.
    Dim intElement As Integer

    Dim strAppVersion As String = visUtilities.GetExeVersion()

    Try

      If mobjOrder Is Nothing Then
        _logger.LogMessage("Cannot log order details - order object is null")
        Return
      End If

      ' Slots 0 to 4 hold the version, a heading and three order summaries, and slot 5 holds the
      ' "Elements: " heading. Slot 6 is either the first session line or the note that the cinema
      ' ID is missing.
      Dim msgDetails(6) As String
      msgDetails(0) = "norraNix v" + strAppVersion
      msgDetails(1) = "An error was encountered processing the following Order - after Payment was Successfully made by the Customer offsite."

      ' Order details
      Dim msgDetailsPartial As String

      msgDetailsPartial = "UserID: " & mobjOrder.UserId & "; "
      msgDetailsPartial = msgDetailsPartial & "CustomerID: " & mobjOrder.CustomerID & "; "
      msgDetailsPartial = msgDetailsPartial & "BookingRef: " & mobjOrder.BookingRef & "; "
      msgDetailsPartial = msgDetailsPartial & "BookingNumber: " & mobjOrder.VistaBookingNumber & "; "
      msgDetailsPartial = msgDetailsPartial & "TransactionNumber: " & mobjOrder.VistaTransNumber & "; "
      msgDetailsPartial = msgDetailsPartial & "TransIdTemp: " & mobjOrder.TransIdTemp & "; "

      msgDetails(2) = msgDetailsPartial

      msgDetailsPartial = "CinemaID: " & mobjOrder.CinemaID & "; "
      msgDetailsPartial = msgDetailsPartial & "ClientID: " & mobjOrder.ClientID & "; "
      msgDetailsPartial = msgDetailsPartial & "ClientClass: " & mobjOrder.ClientClass & "; "
      msgDetailsPartial = msgDetailsPartial & "WorkstationName: " & mobjOrder.WorkstationName & "; "

      msgDetails(3) = msgDetailsPartial

      msgDetailsPartial = "TotalOrderValue(cents): " & mobjOrder.OrderValueinCents & "; "
      msgDetailsPartial = msgDetailsPartial & "BookingFee(cents): " & mobjOrder.BFeeValueinCents & "; "
      msgDetailsPartial = msgDetailsPartial & "TicketValue(cents): " & mobjOrder.TicketValueinCents & "; "
      msgDetailsPartial = msgDetailsPartial & "ConcessionValue(cents): " & mobjOrder.ConcessionValueinCents & "; "
      msgDetailsPartial = msgDetailsPartial & "TotalOrderElements: " & mobjOrder.TotalOrderCount & "; "

      msgDetails(4) = msgDetailsPartial

      Dim oneLineCinemaMovieTickets As String
      Dim oneLineElements As String

      ' First, detail the cinema and sessions to be booked to get them into a single line
      msgDetails(5) = "Elements: "
      oneLineCinemaMovieTickets = msgDetails(1) & " " _
                                  & msgDetails(2) & " " _
                                  & msgDetails(3) & " " _
                                  & msgDetails(4)
      oneLineElements = msgDetails(5)

      ' Session and ticket lines are added only when the order has a cinema ID. Without one, the
      ' order was probably not found and a note is logged instead.
      If mobjOrder.CinemaID <> "" Then
        If Not mobjOrder.Sessions Is Nothing Then

          ' Starts at 5 so that the first session goes into slot 6, with each later session and
          ' ticket line growing the array by one.
          intElement = 5

          For Each objSession As Vista.Connect.WebClient.Session In mobjOrder.Sessions

            intElement += 1
            ReDim Preserve msgDetails(intElement)

            msgDetailsPartial = "   SessionID: " & objSession.SessionId & "; "
            msgDetailsPartial = msgDetailsPartial & "   SessionTime: " & objSession.SessionTime & "; "
            msgDetailsPartial = msgDetailsPartial & "   FilmTitle: " & objSession.FilmTitle & "; "
            msgDetails(intElement) = msgDetailsPartial

            msgDetailsPartial = msgDetailsPartial.Replace(" ", "")
            msgDetailsPartial = msgDetailsPartial.Replace(";", "; ")

            oneLineElements = oneLineElements & "|" & msgDetailsPartial

            For Each objTicket As Vista.Connect.WebClient.Ticket In objSession.Tickets
              intElement += 1
              ReDim Preserve msgDetails(intElement)

              msgDetailsPartial = "       TicketType: " & objTicket.TicketType & "; "
              msgDetailsPartial = msgDetailsPartial & "       TicketDesc: " & objTicket.Description & "; "
              msgDetailsPartial = msgDetailsPartial & "       PackageTicket: " & If(objTicket.IsTicketPackage, "Y", "N") & "; "
              msgDetailsPartial = msgDetailsPartial & "       TotalPrice(cents): " & objTicket.TicketPriceinCents & "; "
              msgDetails(intElement) = msgDetailsPartial
              msgDetailsPartial = msgDetailsPartial.Replace(" ", "")
              msgDetailsPartial = msgDetailsPartial.Replace(";", "; ")

              oneLineElements = oneLineElements & "|" & msgDetailsPartial
            Next

          Next

        End If
      Else
        ' The trimmed current session ID is logged so the missing order can be found.
        Dim userSessionId As String = _userSessionService.GetUserSessionId.Trim

        msgDetails(6) = "Order CinemaID is not set. This is most likely because an order with ID " & userSessionId & " was not found in tblOrder"
      End If

      ' Out put the details as well as we can.
      If Not msgDetails Is Nothing AndAlso msgDetails.Length > 0 Then
        ' Lines are logged one at a time, and slots left empty are skipped.
        For Each msgLine As String In msgDetails
          If Not String.IsNullOrEmpty(msgLine) Then
            _logger.LogMessage(msgLine)
          End If
        Next
      End If
    Catch ex As Exception
      'This method is used in error handling - making sure it  does not throw an uncaught exception
    End Try

  End Sub

  ''' <summary>
  ''' Fills the page fields needed to complete payment and post the confirmation. The flag is True
  ''' when the order is already in history, in which case only the cinema settings are reloaded. Any
  ''' exception is logged and reported as a False result rather than thrown.
  ''' </summary>
  Private Function StoreOrderInfoBeforeOrderCompleted(Optional OrderHasMovedToHistoryTable As Boolean = False) As Boolean
    Dim OrderCompletionError As Boolean = False
    Dim HashTbl_PayDetailsAfterPayment, HashTbl_CinemaAfterPayment As Hashtable
    Try
      ' If the Order has not already been confirmed and entered into tblHistoryXXXXX then we
      ' need to load info from tables leading up to the Order Confirmation stage.
      If Not OrderHasMovedToHistoryTable Then

        ' Decided from the legacy order's sessions here, before the pay details are read, so
        ' CompletePayment knows which email route to take.
        _isOnlineShopOrder = IsOnlineShopOrder(mobjOrder)

        ' Get Payment details submitted by the client, as a late step after Order creation
        ' In this instance not actually required for the Booking Process in NETAXCEPT - info is kept for User purposes
        HashTbl_PayDetailsAfterPayment = visPaymentFinishCommon.GetPaymentFinishPayDetails(mobjOrder)
        ' When no pay details are stored, the card number becomes the "EXTERNALPAYMENT"
        ' placeholder and the expiry becomes the current month and four-digit year, so the
        ' completion request still has values.
        If HashTbl_PayDetailsAfterPayment Is Nothing Then

          ' Assume NetAxcept already received full data for Card Payment, and therefore information not held with Order in tblOrderPayData.
          ' As an extra bonus, this is relevant for those Paying NetAxcept with a PayPal account, who don't actually enter card/payment details on the Web,
          ' Therefore we have No CardNumber, ExpiryMonth or ExpiryYear.
          mstrCardNumber = "EXTERNALPAYMENT"
          mstrCardExpiryMonth = Format(Today, "MM")
          mstrCardExpiryYear = Format(Today, "yyyy")

        Else

          ' Otherwise override values submitted into NetAxcept or PayPal with
          ' values that the Client entered (Updated) by the Web User.
          If String.IsNullOrEmpty(mstrCardNumber) Then
            ' Request values take precedence: each stored detail is used only when the matching
            ' field is still empty. A stored card number that is missing also falls back to
            ' "EXTERNALPAYMENT".
            mstrCardNumber = visUtilities.Nz(HashTbl_PayDetailsAfterPayment("CARD_NUMBER"), "EXTERNALPAYMENT")
          End If

          ' Record the Card Type as selected by User during Payment Processing by the Client.
          If String.IsNullOrEmpty(mstrCardType) Then
            mstrCardType =
              visUtilities.Nz(HashTbl_PayDetailsAfterPayment("CARD_TYPE"), "")
          End If

          ' Mind the trap here..  In a Sale with Sales Server after Loyalty Balances are fetched from Sales Server,
          ' the greater context of this page does NOT change with the current value passed by NETAXCEPT GatewayRef
          ' when compared with the UserID submitted to that gateway for processing.
          ' We have the PayDetails INSIDE the Order at this stage..

          ' Record Card Expiry
          mstrCardExpiryMonth = HashTbl_PayDetailsAfterPayment("CARD_EXPIRY_MONTH")
          ' Unlike the other details, the expiry always comes from the stored pay details,
          ' replacing anything set earlier.
          mstrCardExpiryYear = HashTbl_PayDetailsAfterPayment("CARD_EXPIRY_YEAR")

          ' Customer Details
          If String.IsNullOrEmpty(mstrCustName) Then
            mstrCustName = HashTbl_PayDetailsAfterPayment("CUST_NAME")
          End If

          If String.IsNullOrEmpty(mstrEmail) Then
            mstrEmail = HashTbl_PayDetailsAfterPayment("CUST_EMAIL")
          End If

          If String.IsNullOrEmpty(mstrCustPhone) Then
            mstrCustPhone = HashTbl_PayDetailsAfterPayment("CUST_PHONE")
          End If

          If String.IsNullOrEmpty(mstrCustMobileMake) Then
            mstrCustMobileMake = HashTbl_PayDetailsAfterPayment("CUST_MOBILE_MAKE")
          End If

          If String.IsNullOrEmpty(mstrCustMobileModel) Then
            mstrCustMobileModel = HashTbl_PayDetailsAfterPayment("CUST_MOBILE_MODEL")
          End If

          ' In the case where the customer was required to enter their Loyalty Club details
          ' to proceed with their booking, use the loyalty number stored with the pay details.
          If String.IsNullOrEmpty(mstrLoyaltyCardNumber) Then
            mstrLoyaltyCardNumber = HashTbl_PayDetailsAfterPayment("CUST_LOYALTY_NUM")
          End If

          ' Send SMS Select - Yes or No?
          If String.IsNullOrEmpty(mstrSendSMS) Then
            mstrSendSMS = HashTbl_PayDetailsAfterPayment("CUST_SEND_SMS")
          End If

        End If

        ' Get Cinema and Transaction & Booking Details from tblHistoryXXXXX
        ' and reconfirm that the Order has been Confirmed.
        HashTbl_CinemaAfterPayment = visPaymentFinishCommon.GetPaymentFinishOrderDetails(mobjOrder, mstrCurrentLang, mstrCustPhone)

        ' Without order details, only the cinema ID, order value and booking number are taken from
        ' the legacy order. The movie, session, ticket and SMS fields stay as they were.
        If HashTbl_CinemaAfterPayment Is Nothing Then
          mstrCinemaId = mobjOrder.CinemaID
          mintOrderInCents = mobjOrder.OrderValueinCents
          mstrBookingNo = CStr(mobjOrder.VistaBookingNumber)
        Else
          ' Every key is read without a default. A missing key gives Nothing, and for the integer
          ' and date fields that becomes zero or the default date.
          mstrCinemaId = HashTbl_CinemaAfterPayment("CINEMA_ID")
          mstrCinemaName = HashTbl_CinemaAfterPayment("CINEMA_NAME")
          mintOrderInCents = HashTbl_CinemaAfterPayment("ORDER_VALUE_CENTS")
          mstrOrderTotal = HashTbl_CinemaAfterPayment("ORDER_TOTAL")
          mstrMovieName = HashTbl_CinemaAfterPayment("MOVIE_NAME")
          mstrSessionDate = HashTbl_CinemaAfterPayment("SESSION_DATE")
          mstrSessionTime = HashTbl_CinemaAfterPayment("SESSION_TIME")
          mstrTicketInfo = HashTbl_CinemaAfterPayment("TICKET_INFO")
          mstrTicketVouchersUsed = HashTbl_CinemaAfterPayment("TKT_VOUCHERS_USED")
          mstrBookingNo = HashTbl_CinemaAfterPayment("BOOKING_NUMBER")
          mstrBookingId = HashTbl_CinemaAfterPayment("BOOKING_ID")
          mstrTransNo = HashTbl_CinemaAfterPayment("TRANS_NUMBER")
          mstrPhoneNumberSMS = HashTbl_CinemaAfterPayment("SMS_PHONE_NUMBER")
          mstrBarcodeBookingNum = HashTbl_CinemaAfterPayment("SMS_BARCODE")
          mstrSessionMovieName = HashTbl_CinemaAfterPayment("SMS_MOVIE_NAME")
          mstrSessionCinemaName = HashTbl_CinemaAfterPayment("SMS_CINEMA_NAME")
          mdtmSessionDateTime = HashTbl_CinemaAfterPayment("SMS_DATE_TIME")
          mstrSMSBodyText = HashTbl_CinemaAfterPayment("SMS_BODY_TEXT")
          mstrConcessionInfo = HashTbl_CinemaAfterPayment("CONCESSION_INFO")
        End If

        ' If the encrypted transaction number is still empty and the legacy order has a positive
        ' transaction number, that number replaces whatever the request or order details gave.
        If String.IsNullOrEmpty(mstrTransNoEnc) And mobjOrder.VistaTransNumber > 0 Then
          mstrTransNo = mobjOrder.VistaTransNumber.ToString
        End If

        ' Both tables are emptied once their values have been copied into the page fields.
        If Not HashTbl_CinemaAfterPayment Is Nothing Then
          HashTbl_CinemaAfterPayment.Clear()
        End If

        If Not HashTbl_PayDetailsAfterPayment Is Nothing Then
          HashTbl_PayDetailsAfterPayment.Clear()
        End If

        ' Normal case: settings are looked up by the legacy order's cinema. In the history case
        ' below they come from the cinema ID in the request instead.
        mhshPaymentFinishConfig = visPaymentFinishCommon.GetPaymentFinishConfigSettings(mobjOrder.CinemaID)

      Else
        mhshPaymentFinishConfig = visPaymentFinishCommon.GetPaymentFinishConfigSettings(mstrCinemaId)

      End If

      ' A missing ENABLE_P@H key makes ToString throw, which the catch turns into a False result
      ' for the whole method.
      mblnPrintAtHome = mhshPaymentFinishConfig("ENABLE_P@H").ToString.ToUpper = "Y"
      mstrCinEmailFromAddress = mhshPaymentFinishConfig("EMAIL_SENDER_ADDR")
      mstrCinEmailDisplayName = mhshPaymentFinishConfig("EMAIL_SENDER_NAME")
      mstrCinEmailCopyAddress = mhshPaymentFinishConfig("EMAIL_COPY_ADDR")

      ' Both numbers are converted at the end, after every source that could have set them has
      ' run.
      mstrTransNoEnc = visUtilities.InvokeNum("SET_NUM", mstrTransNo)
      mstrBookingNoEnc = visUtilities.InvokeNum("SET_NUM", mstrBookingNo)

    Catch ex As Exception
      Me._logger.LogMessage(ex.ToString)
      OrderCompletionError = True
    End Try
    Return Not OrderCompletionError
  End Function

  ''' <summary>
  ''' Commits the payment through the legacy order and then handles loyalty balances, SMS and the
  ''' confirmation email. Balances are read before and after the commit, so the confirmation page
  ''' can show both. Any exception or a failed commit returns False.
  ''' </summary>
  Private Function CompletePayment(order As Order) As Boolean

    Dim hshBalances As Hashtable
    Dim arrMemberParams() As String
    Dim dblPointsRemaining, dblPointsChange As Double
    Dim strError, strLoyaltyTimedOut, strGroup As String
    Dim strBalanceName As String = String.Empty
    Dim htPaymentExtraParams As Hashtable = New Hashtable

    Try
      _logger.LogTrace(className,
                       "CompletePayment",
                       $"Beginning ComplatePayment for Order {order.UserSessionId}")

      ' Phase one records each loyalty balance before payment, as "|before|". For example, 120.5
      ' points with 2 decimals is stored as "|120.50|".
      If mblnLoyaltyActive Then

        ' Initialise loyalty balance hashtable
        hshBalances = New Hashtable

        ' A member already attached to the order gives its balances directly. Errors reading them
        ' are ignored, so the balance table may be left partly filled.
        If Not mobjOrder.LoyaltyMemberData Is Nothing Then

          Try
            If mobjOrder.LoyaltyMemberData.BalanceList.Count > 0 Then
              For loopBalances = 0 To mobjOrder.LoyaltyMemberData.BalanceList.Count - 1
                strBalanceName = CType(mobjOrder.LoyaltyMemberData.BalanceList(loopBalances), Vista.Loyalty.Interpreter.BalanceType).Name
                dblPointsRemaining = CType(mobjOrder.LoyaltyMemberData.BalanceList(loopBalances), Vista.Loyalty.Interpreter.BalanceType).PointsRemaining
                hshBalances.Add(strBalanceName, "|" + FormatNumber(dblPointsRemaining, mintPointsDecimals) + "|")
              Next
            End If
          Catch exBalances As Exception
            ' Do nothing, handled properly below
          End Try

        Else

          ' With no member attached and ONPAYMENT sign-in, the member is logged in from the card
          ' number the customer entered, only to read the opening balances.
          If visUtilities.GetLoyaltyPurchaseSignInMethod = "ONPAYMENT" Then

            Try
              mobjOrder.LoyaltyLocalTimeoutSecs = mintLoyaltyConnTimeout

              ' Authenticate and retrieve Loyalty balances if it is an ONPAYMENT sign-in
              If mstrLoyaltyCardNumber <> "" Then

                ' The card number alone identifies the member. When loyalty is restricted to the
                ' default club, the default club ID is added as a second parameter.
                ReDim arrMemberParams(0)

                arrMemberParams(0) = mstrLoyaltyCardNumber

                If _clientConfigurationService.RestrictLoyaltyToDefaultClub Then
                  ReDim Preserve arrMemberParams(1)
                  arrMemberParams(1) = _clientConfigurationService.LoyaltyDefaultClubId
                End If

                mobjOrder.ClientClass = _clientApplicationIdentifiers.ClientClass

                Dim vLoyaltyCallResult As Integer = mobjOrder.ValidateLoyaltyMember(Vista.Connect.WebClient.Order.ValidateLoyaltyMemberMode.vlmmLogin,
                                                                                    arrMemberParams,
                                                                                    strError,
                                                                                    _configurationService.LoyaltyViaSalesServer,
                                                                                    _configurationService.LoyaltyLocalSettings(_clientApplicationIdentifiers.ClientClass),
                                                                                    True,
                                                                                    visUtilities.GetUserLoyaltyID(Context),
                                                                                    strGroup)

                ' Only a zero result with an empty-or-zero error leads to balances being recorded.
                ' A timeout code sets the timeout flag, and any other failure records no balances.
                If vLoyaltyCallResult = 0 And strError = 0 Then

                  If Not mobjOrder.LoyaltyMemberData Is Nothing Then

                    If mobjOrder.LoyaltyMemberData.BalanceList.Count > 0 Then
                      For loopBalances = 0 To mobjOrder.LoyaltyMemberData.BalanceList.Count - 1
                        strBalanceName = CType(mobjOrder.LoyaltyMemberData.BalanceList(loopBalances), Vista.Loyalty.Interpreter.BalanceType).Name
                        dblPointsRemaining = CType(mobjOrder.LoyaltyMemberData.BalanceList(loopBalances), Vista.Loyalty.Interpreter.BalanceType).PointsRemaining
                        hshBalances.Add(strBalanceName, "|" + FormatNumber(dblPointsRemaining, mintPointsDecimals) + "|")
                      Next
                    End If

                  End If

                ElseIf vLoyaltyCallResult = LTY_LOCAL_TIMEOUT Then

                  strLoyaltyTimedOut = "Y"

                Else

                  dblPointsRemaining = -1

                End If

              End If

            Catch

              dblPointsRemaining = -1

            End Try

            ' The member found only for reading balances is detached again, so the payment
            ' completion runs with no member on the order.
            If Not mobjOrder.LoyaltyMemberData Is Nothing Then
              mobjOrder.LoyaltyMemberData = Nothing
            End If

          End If

        End If

      End If

      ' When the gateway returned a reference, it is sent with the completion as the
      ' RETURN_PAYTRANSREF extra parameter.
      If Not String.IsNullOrEmpty(mstrGatewayRef) Then

        ' Call ActionVistaPaymentCompletionPhase VIPWebOrderingWAX API function to commit the payment and confirm the order.
        htPaymentExtraParams.Add("RETURN_PAYTRANSREF", mstrGatewayRef)

      End If

      mobjOrder.ClientClass = _clientApplicationIdentifiers.ClientClass

      Dim OrderHistId As String = Nothing
      ' The data language (primary or alternate, depending on the user's language) is matched by
      ' file name to find its IETF tag. If no language matches, the tag is empty.
      Dim dataLanguage = If(_userLanguageService.IsPrimaryLang(), _configurationService.PrimaryDataLanguage, _configurationService.AlternateDataLanguage)
      Dim paymentCompletionLanguage = _languageRepository.GetAll().FirstOrDefault(Function(l) l.FileName = dataLanguage)
      Dim IETFTag As String = If(paymentCompletionLanguage IsNot Nothing, paymentCompletionLanguage.IETFTag, "").ToString()

      ' The completion request uses the page fields set by StoreOrderInfoBeforeOrderCompleted.
      ' Print data is requested only when print-at-home is enabled, and paper tickets are printed
      ' only when the booking print format is PaperTicket.
      Dim actionPayCompletionReq As New Vista.Connect.WebClient.Services.Requests.ActionVistaPaymentCompletionPhaseRequest With {
             .BookingName = mstrCustName,
             .UnpaidBooking = False,
             .GetPrintData = mblnPrintAtHome,
             .PrintTemplate = mhshPaymentFinishConfig("P@H_TEMPLATE"),
             .LoyaltyViaSalesServer = _configurationService.LoyaltyViaSalesServer,
             .LoyaltyLocalSettings = _configurationService.LoyaltyLocalSettings(_clientApplicationIdentifiers.ClientClass),
             .BrowserSession = String.Empty,
             .SetMemberOnPayment = False,
             .PrintTickets = _printAtHomeSettings.BookingPrintFormat = PrintFormat.PaperTicket,
             .GenerateConcessionVoucherPrintStream = False,
             .PrintReceipt = False,
             .UserLanguageTag = IETFTag,
             .PayData = New WebClient.PaymentData With {
                .PaymentValueinCents = mintOrderInCents,
                .BankTransactionNumber = String.Empty,
                .CardNumber = mstrCardNumber,
                .CardHash = mstrCardHash,
                .PaymentWSCode = mhshPaymentFinishConfig("CLIENT_CODE"),
                .OfflinePayment = False,
                .CardType = mstrCardType,
                .CardExpiryMonth = mstrCardExpiryMonth,
                .CardExpiryYear = mstrCardExpiryYear,
                .CardValidFromMonth = String.Empty,
                .CardValidFromYear = String.Empty,
                .CardIssueNumber = String.Empty
              }
            }

      ' An extra parameter is added only if PaymentData does not already hold that key, so values
      ' set by PaymentData itself are never overwritten.
      If (Not htPaymentExtraParams Is Nothing) Then
        For Each key As Object In htPaymentExtraParams.Keys()
          Dim value As Object = htPaymentExtraParams(key)
          If Not actionPayCompletionReq.PayData.PaymentExtraParams.ContainsKey(key) Then
            actionPayCompletionReq.PayData.PaymentExtraParams.Add(key, value)
          End If
        Next
      End If

      ' OrderHistId is filled by the call and later used only in the email failure log messages.
      Dim resultCode = mobjOrder.ActionVistaPaymentCompletionPhase(actionPayCompletionReq, True, True, True, OrderHistId, strError)
      _logger.LogTrace(className,
                       "CompletePayment",
                       String.Format("ActionVistaPaymentCompletionPhase complete for Order {0}", order.UserSessionId))

      ' The payment fails unless the result code is 0 and the error text is exactly "OK".
      If Not resultCode = 0 Or Not strError = "OK" Then

        WebClient.DataServices.ClientErrorMgr(resultCode, _
                                  "An error has occurred when committing payment in Vista. Details - " + strError, _
                                  "visWebPaymentFinish - CompletePayment", mstrConfigUtilAppID)
        Return False


      Else

        ' Reload the order loyalty data so CompleteOrderLoyaltyProcessing
        ' will process the loyalty for all order types and not only basket loyalty purchases
        _orderRepository.ReloadOrder(order)

        ' The SMS is sent only when the customer asked for one and the client configuration allows
        ' SMS during payment.
        If UCase(mstrSendSMS) = "Y" And _clientConfigurationService.SendSMSDuringPayment Then

          'Send the user an SMS with a mobile barcode
          mstrSMSSuccess = visPaymentFinishCommon.SendSMSTicket(mstrPhoneNumberSMS,
                                                                        mstrBarcodeBookingNum,
                                                                        mstrSMSBodyText,
                                                                        "",
                                                                        mstrCustMobileMake,
                                                                        mstrCustMobileModel,
                                                                        "",
                                                                        "",
                                                                        "",
                                                                        "",
                                                                        mstrSessionMovieName,
                                                                        mdtmSessionDateTime,
                                                                        mstrSessionCinemaName,
                                                                        strError)

        End If

        ' Phase two reads balances after payment and appends them to the phase-one values.
        If mblnLoyaltyActive Then

          If hshBalances Is Nothing Then
            hshBalances = New Hashtable
          End If

          ' When a member is attached, an update call is made with the member and club ID. This
          ' completes the points deduction and returns the new balances.
          If Not mobjOrder.LoyaltyMemberData Is Nothing Then

            Try
              mobjOrder.LoyaltyLocalTimeoutSecs = mintLoyaltyConnTimeout

              ReDim arrMemberParams(1)

              arrMemberParams(0) = mobjOrder.LoyaltyMemberData.MemberID
              arrMemberParams(1) = mobjOrder.LoyaltyMemberData.ClubID

              ' COMPLETE LOYALTY POINTS DEDUCTION
              mobjOrder.ClientClass = _clientApplicationIdentifiers.ClientClass

              Dim vLoyaltyCallResult As Integer = mobjOrder.ValidateLoyaltyMember(Vista.Connect.WebClient.Order.ValidateLoyaltyMemberMode.vlmmUpdate,
                                                                                  arrMemberParams,
                                                                                  strError,
                                                                                  _configurationService.LoyaltyViaSalesServer,
                                                                                  _configurationService.LoyaltyLocalSettings(_clientApplicationIdentifiers.ClientClass),
                                                                                  False,
                                                                                  String.Empty,
                                                                                  strGroup)

              ' The updated legacy member data is copied onto the Connect order, so later steps on
              ' that order see it.
              order.LoyaltyMember = mobjOrder.LoyaltyMemberData

              If vLoyaltyCallResult = 0 And strError = 0 Then

                If mobjOrder.LoyaltyMemberData Is Nothing Then
                  ' A successful call with no member data returned jumps past the balance loop.
                  GoTo SkipAssignBalances
                End If

                If mobjOrder.LoyaltyMemberData.BalanceList.Count > 0 Then
                  For loopBalances = 0 To mobjOrder.LoyaltyMemberData.BalanceList.Count - 1
                    strBalanceName = CType(mobjOrder.LoyaltyMemberData.BalanceList(loopBalances), Vista.Loyalty.Interpreter.BalanceType).Name
                    dblPointsChange = CType(mobjOrder.LoyaltyMemberData.BalanceList(loopBalances), Vista.Loyalty.Interpreter.BalanceType).PointsRemaining

                    ' A name seen before payment gets its new balance appended, for example
                    ' "|120|" becomes "|120|95". A name new after payment gets "|0|" before its
                    ' balance, giving "|0|95".
                    If hshBalances.ContainsKey(strBalanceName) Then
                      hshBalances.Item(strBalanceName) = hshBalances.Item(strBalanceName) & FormatNumber(dblPointsChange, mintPointsDecimals)
                    Else
                      hshBalances.Add(strBalanceName, "|0|" & FormatNumber(dblPointsChange, mintPointsDecimals))
                    End If

                  Next
                End If

SkipAssignBalances:
              Else

                If vLoyaltyCallResult = LTY_LOCAL_TIMEOUT Then ' Loyalty Connection Timed-Out
                  strLoyaltyTimedOut = "Y"
                End If

              End If
            Catch ' ... this error between Api call above and update call below

            End Try

          Else

            ' How this works when the ONPAYMENT option for setting Loyalty Member data is turned on:
            ' GENERATES A NEW VALUE - because it is another API call out to the Loyalty Club, and must return fresh
            ' figures. strGroup should be empty.
            If visUtilities.GetLoyaltyPurchaseSignInMethod = "ONPAYMENT" Then

              ' Otherwise, update the Loyalty Member after payment
              ' This time with a null strGroup passed below, to force the validate a group determination.
              Try
                ' Without an attached member, the ONPAYMENT case logs the member in again by card
                ' number to fetch fresh balances after payment.
                mobjOrder.LoyaltyLocalTimeoutSecs = mintLoyaltyConnTimeout

                If mstrLoyaltyCardNumber <> "" Then

                  ReDim arrMemberParams(0)

                  arrMemberParams(0) = mstrLoyaltyCardNumber

                  If _clientConfigurationService.RestrictLoyaltyToDefaultClub Then
                    ReDim Preserve arrMemberParams(1)
                    arrMemberParams(1) = _clientConfigurationService.LoyaltyDefaultClubId
                  End If

                  mobjOrder.ClientClass = _clientApplicationIdentifiers.ClientClass

                  Dim vLoyaltyCallResult As Integer = mobjOrder.ValidateLoyaltyMember(Vista.Connect.WebClient.Order.ValidateLoyaltyMemberMode.vlmmLogin,
                                                                                      arrMemberParams,
                                                                                      strError,
                                                                                      _configurationService.LoyaltyViaSalesServer,
                                                                                      _configurationService.LoyaltyLocalSettings(_clientApplicationIdentifiers.ClientClass),
                                                                                      True,
                                                                                      visUtilities.GetUserLoyaltyID(Context),
                                                                                      strGroup)

                  If vLoyaltyCallResult = 0 And strError = 0 Then

                    If Not mobjOrder.LoyaltyMemberData Is Nothing Then

                      If mobjOrder.LoyaltyMemberData.BalanceList.Count > 0 Then
                        For loopBalances = 0 To mobjOrder.LoyaltyMemberData.BalanceList.Count - 1
                          strBalanceName = CType(mobjOrder.LoyaltyMemberData.BalanceList(loopBalances), Vista.Loyalty.Interpreter.BalanceType).Name
                          dblPointsChange = CType(mobjOrder.LoyaltyMemberData.BalanceList(loopBalances), Vista.Loyalty.Interpreter.BalanceType).PointsRemaining

                          If hshBalances.ContainsKey(strBalanceName) Then
                            hshBalances.Item(strBalanceName) = hshBalances.Item(strBalanceName) & FormatNumber(dblPointsChange, mintPointsDecimals)
                          Else
                            hshBalances.Add(strBalanceName, "|0|" & FormatNumber(dblPointsChange, mintPointsDecimals))
                          End If

                        Next
                      End If

                    End If

                  ElseIf vLoyaltyCallResult = LTY_LOCAL_TIMEOUT Then

                    strLoyaltyTimedOut = "Y"

                  End If
                End If

              Catch

              End Try

              ' The member is detached again after reading, as in phase one.
              mobjOrder.LoyaltyMemberData = Nothing

            End If

          End If

          ' Entries are joined as name, value and "|", and the last character is then removed. For
          ' example, Points "|120|95" and Bonus "|0|5" give "Points|120|95|Bonus|0|5". Hashtable
          ' order is not defined, so the order of names may vary.
          If hshBalances.Count > 0 Then
            mstrLoyaltyPointsBalances = ""
            For Each PointsKey In hshBalances.Keys
              mstrLoyaltyPointsBalances = mstrLoyaltyPointsBalances & PointsKey & hshBalances.Item(PointsKey) & "|"
            Next
            mstrLoyaltyPointsBalances = Left(mstrLoyaltyPointsBalances, mstrLoyaltyPointsBalances.Length - 1)
          End If

          ' Only a timeout from one of the loyalty calls overrides the current timeout flag.
          If strLoyaltyTimedOut <> "" Then
            mstrLoyaltyTimeout = strLoyaltyTimedOut
          End If

        End If

      End If

      '- Notification (CONFIRMATION EMAIL)
      If _configurationService.SendBookingConfirmationEmails Then
        ' Cinema orders use ConfirmationEmail built from a freshly reloaded order, because the
        ' purchased items have to be loaded again. Shop orders go through the order email service
        ' instead.
        If _isOnlineShopOrder = False Then
          If String.IsNullOrEmpty(mstrUserId) Then
            mstrUserId = mobjOrder.UserId
          End If

          ' Connection Point - must reload the order to include the purchased items for sending the e-mails
          Dim orderState As Order = GetEntireConnectOrder(mobjOrder.UserId)
          Dim confirmationEmail As New ConfirmationEmail(orderState,
                                                         _cinemaService,
                                                         _configurationService,
                                                         _passManagementService,
                                                         _passGenerationService,
                                                         _formattingService,
                                                         _logger,
                                                         _attributeService,
                                                         _sessionRepository,
                                                         _clientApplicationIdentifiers,
                                                         _cinemaDisplaySettings,
                                                         _orderTranslationsLoader,
                                                         _cinemaTranslationsLoader,
                                                         _attributeTranslationsLoader,
                                                         _orderTicketService,
                                                         _userLanguageService,
                                                         _orderPrintStreamRepository,
                                                         _cinemaOperatorRepository,
                                                         _printAtHomeSettings,
                                                         _clientConfigurationService.AppId,
                                                         "")
          ' When the booking print format is paper ticket, the print receipt is attached as a PDF.
          Dim sendPrintReceiptAsPdf As Boolean = (_printAtHomeSettings.BookingPrintFormat = PrintFormat.PaperTicket)
          Dim result As Boolean = confirmationEmail.SendConfirmationEmail(Nothing, Nothing, False, sendPrintReceiptAsPdf, _configurationService.TicketFeeDisplayMode)
          If result = False Then
            _logger.LogMessage($"Booking confirmation email failed to send for order with history id: {OrderHistId}")
          End If
          ' A failed cinema email does not fail the payment. It is only recorded as "N" for the
          ' confirmation page.
          mstrEmailSuccess = If(result, "Y", "N")
        Else
          '- Send the purchase confirmation email Via Vista Connect.
          Try
            ' A shop email failure is logged and ignored, and mstrEmailSuccess keeps its earlier
            ' value.
            _orderEmailService.SendConfirmationEmail(order, False)
          Catch ex As Exception
            _logger.LogMessage($"Confirmation email failed to send for order with history id: {OrderHistId}", ex)
          End Try
        End If
      End If

      ' Completion has succeeded at this point, whatever the results of the SMS, loyalty and email
      ' steps.
      Return True
    Catch ex As Exception
      _logger.LogMessage("Error occured while completing payment.", ex)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Registers a startup script that fills the hidden fields of frmWebPaymentFinish and clicks
  ''' btnSubmit. The browser therefore posts cinema, booking, email, SMS and loyalty results to the
  ''' confirmation URL set as its PostBackUrl.
  ''' </summary>
  Private Sub PostToConfirmationPage()

    Dim sbJavaScript As StringBuilder = New StringBuilder
    sbJavaScript.Append("<script language='javascript'>")
    sbJavaScript.Append("  document.frmWebPaymentFinish.cinemaid.value='" & visUtilities.JScriptSafeString(mstrCinemaId) & "';")
    sbJavaScript.Append("  document.frmWebPaymentFinish.bookingnumber.value='" & visUtilities.JScriptSafeString(mstrBookingNoEnc) & "';")
    ' An empty email result is posted as "Y".
    sbJavaScript.AppendFormat("  document.frmWebPaymentFinish.txtEmailSent.value='{0}';", If(String.IsNullOrEmpty(mstrEmailSuccess), "Y", mstrEmailSuccess))

    ' The SMS result field is filled only when a barcode provider DLL is configured and an SMS
    ' result exists.
    If visConfigSettings.BarcodeProviderDLL() <> "" AndAlso mstrSMSSuccess <> "" Then
      sbJavaScript.Append("  document.frmWebPaymentFinish.txtSMSSuccess.value='" & visUtilities.JScriptSafeString(mstrSMSSuccess) & "';")
    End If

    sbJavaScript.Append("  document.frmWebPaymentFinish.txtLtyBalances.value='" & visUtilities.JScriptSafeString(mstrLoyaltyPointsBalances) & "';")
    sbJavaScript.Append("  document.frmWebPaymentFinish.txtLtyTimeoutErr.value='" & visUtilities.JScriptSafeString(mstrLoyaltyTimeout) & "';")

    Dim url As String = TicketingUrls.GetConfirmationUrl(mstrCinemaId, mstrBookingNoEnc, _userLanguageService.IsPrimaryLang)
    If _configurationService.IsDualLanguage Then
      ' On dual-language sites visLang is appended with "&" if the URL already has a query string,
      ' otherwise with "?".
      btnSubmit.PostBackUrl = url & If(url.Contains("?"), "&", "?") & "visLang=" & mstrCurrentLang
    Else
      btnSubmit.PostBackUrl = url
    End If
    ' The click comes after the PostBackUrl is set on the server, so the automatic post goes to
    ' the confirmation page and not back to this page.
    sbJavaScript.Append("  document.getElementById('btnSubmit').click();")

    sbJavaScript.Append("</script>")

    Me.RegisterStartupScript("Post", sbJavaScript.ToString())
  End Sub

  ''' <summary>
  ''' A legacy order counts as an online shop order when its session list is Nothing or empty. Any
  ''' order with at least one session is a cinema booking.
  ''' </summary>
  Private Shared Function IsOnlineShopOrder(order As Vista.Connect.WebClient.Order) As Boolean
    If order.Sessions IsNot Nothing AndAlso order.Sessions.Count <> 0 Then
      Return False
    End If
    Return True
  End Function
End Class
