Imports Vista.Web.Mvc
Imports System.Web
Imports System.Web.Services
Imports Ninject
Imports InternetTicketing.Domain
Imports InternetTicketing.Domain.Services
Imports Vista.Api
Imports Vista.Connect
Imports Vista.Connect.Configuration.GiftStore
Imports Vista.Connect.Repositories
Imports Vista.Connect.Services
Imports Vista.Connect.Session
Imports Vista.Connect.WebClient
Imports Vista.Infrastructure.Configuration
Imports Vista.Loyalty.Interpreter
Imports Vista.Web
Imports InternetTicketing.Controls
Imports InternetTicketing.Controls.WebForms
Imports InternetTicketing.Domain.Services.Requests.Authentication
Imports InternetTicketing.Domain.Services.Responses.Authentication
Imports InternetTicketing.Infrastructure
Imports InternetTicketing.Infrastructure.Localisation
Imports InternetTicketing.Infrastructure.Routing

''' <summary>
''' Drives the order confirmation step of ticket and shop checkout: it reloads the in-progress
''' order, checks that it can still be edited, finalises it for payment on first display and fills a
''' view model that the markup renders. On the Next postback it reads the posted contact, delivery
''' and payment fields and validates them. It then either redirects to an external or hosted payment
''' page, or completes the order directly and routes the customer on to the loyalty or confirmation
''' pages. The order, cinema, version tracker and payment methods are loaded into fields during Load
''' and shared by every later handler, so the button handlers rely on Load having run first. A
''' shared page method also lets client script delete a stored card from the card wallet.
''' </summary>
Public Class Confirm
    Inherits OrderPage

    ''' <summary>
    ''' Controls declared by the markup; WithEvents lets the Handles clauses below attach to their
    ''' server-side click events.
    ''' </summary>
    Protected WithEvents confirmForm As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents BreadcrumbControl As Global.InternetTicketing.Controls.WebForms.BreadcrumbControl
    Protected WithEvents SignInWidget As Global.norraNix.SignInWidget
    Protected WithEvents SignedInWidget As Global.norraNix.SignedInWidget
    Protected WithEvents CountdownTimer As Global.InternetTicketing.Controls.WebForms.CountdownControl
    Protected WithEvents Cart As Global.InternetTicketing.Controls.WebForms.CartControl
    Protected WithEvents continueShopping As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents cancelOrder As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents [next] As Global.System.Web.UI.HtmlControls.HtmlButton
    ''' <summary>
    ''' Hidden field that the version tracker uses to carry the order's last-updated time through
    ''' postbacks.
    ''' </summary>
    Protected WithEvents txtDateOrderChanged As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents assignGiftDialog As Global.norraNix.Controls.AssignGiftDialog

    ''' <summary>
    ''' Services resolved once per page instance in the constructor and used by the load and click
    ''' handlers.
    ''' </summary>
    Private ReadOnly _clientApplicationConfigurationService As IClientApplicationConfigurationService
    Private ReadOnly _cinemaService As ICinemaService
    Private ReadOnly _orderDomainService As OrderDomainService
    Private ReadOnly _orderPaymentService As IOrderPaymentService
    Private ReadOnly _orderConfirmService As IOrderConfirmService
    Private ReadOnly _confirmOrderFieldConfigService As IConfirmOrderFieldConfigurationService
    Private ReadOnly _orderDeliveryAddressFieldConfigService As IOrderDeliveryAddressConfigurationService
    Private ReadOnly _orderValidationService As IOrderValidationService
    Private ReadOnly _sessionRepository As ISessionRepository
    Private ReadOnly _orderConcessionService As IOrderConcessionService
    Private ReadOnly _authenticationService As IAuthenticationService
    Private ReadOnly _orderService As IOrderService
    Private ReadOnly _giftStoreSettings As IGiftStoreSettings

    ''' <summary>
    ''' Per-request state filled during Load in a fixed order; every later step reads these instead
    ''' of reloading them.
    ''' </summary>
    Private _order As Vista.Connect.Order
    Private _cinema As Cinema
    Private _orderVersionTracker As WebFormsOrderVersionTracker
    Private _paymentMethods As PaymentMethods

    ''' <summary>
    ''' Exposed to the markup for rendering; the click handlers also write error messages and posted
    ''' fields into it so the re-rendered form shows them.
    ''' </summary>
    Protected Model As ConfirmViewModel
    Protected Formatter As IFormattingService

    ''' <summary>
    ''' Services are pulled from the shared Ninject kernel because the runtime, not the container,
    ''' constructs the page.
    ''' </summary>
    Protected Sub New()
        _cinemaService = DependencyModule.Kernel.Get(Of ICinemaService)()
        _sessionRepository = DependencyModule.Kernel.Get(Of ISessionRepository)()
        _clientApplicationConfigurationService = DependencyModule.Kernel.Get(Of IClientApplicationConfigurationService)()
        _confirmOrderFieldConfigService = DependencyModule.Kernel.Get(Of IConfirmOrderFieldConfigurationService)()
        _orderDeliveryAddressFieldConfigService = DependencyModule.Kernel.Get(Of IOrderDeliveryAddressConfigurationService)()
        _orderPaymentService = DependencyModule.Kernel.Get(Of IOrderPaymentService)()
        _orderConfirmService = DependencyModule.Kernel.Get(Of IOrderConfirmService)()
        _orderValidationService = DependencyModule.Kernel.Get(Of IOrderValidationService)()
        _orderService = DependencyModule.Kernel.Get(Of IOrderService)()
        _orderDomainService = DependencyModule.Kernel.Get(Of OrderDomainService)()
        _orderConcessionService = DependencyModule.Kernel.Get(Of IOrderConcessionService)()
        _authenticationService = DependencyModule.Kernel.Get(Of IAuthenticationService)()
        _giftStoreSettings = DependencyModule.Kernel.Get(Of IGiftStoreSettings)()

        Formatter = DependencyModule.Kernel.Get(Of IFormattingService)()
    End Sub

    ''' <summary>
    ''' Shared page method so client script can call it without a postback; it has no page state and
    ''' resolves its own wallet service.
    ''' </summary>
    <WebMethod()>
    Public Shared Sub DeleteCardFromCardWallet(cardWalletToken As String)
        Dim cardWalletService = DependencyModule.Kernel.Get(Of ICardWalletService)()
        ' The card is looked up by its wallet token first, because removal takes the card object
        ' rather than the token.
        Dim cardToDelete As WalletCard = cardWalletService.GetCardByToken(cardWalletToken)
        cardWalletService.RemoveCardFromWallet(cardToDelete)
    End Sub

    ''' <summary>
    ''' The order of steps matters: the cinema needs the order's CinemaId, the tracker needs the
    ''' order and hidden field, and validation needs the tracker. Payment methods are loaded before
    ''' the view model, which copies them.
    ''' </summary>
    Private Sub OnPageLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LoadOrder()
        LoadCinema()
        LoadOrderVersionTracker()
        ' May redirect away, which ends the request before any of the setup below runs.
        EnsureOrderIsOkToEdit()

        ' Shop orders without a delivery method get the default one before finalising and
        ' rendering, so later delivery checks see a method set.
        If _order.IsOnlineShopOrder AndAlso Not _order.IsDeliveryMethodSet Then
            _orderConcessionService.SetDefaultDeliveryMethod(_order)
        End If

        ' Finalising happens only on the first GET; on postbacks the order is already finalised,
        ' and pay on pickup re-finalises it in OnNextClick.
        If Not IsPostBack Then
            FinaliseOrderForPayments()
        End If

        LoadPaymentMethods()
        SetupCartControl()
        SetupCountdownControl()
        SetupBreadcrumbControl()
        LoadViewModel()
    End Sub

    ''' <summary>
    ''' Ties the order to the hidden date field, so edits made from another window or tab can be
    ''' detected on postback.
    ''' </summary>
    Private Sub LoadOrderVersionTracker()
        _orderVersionTracker = New WebFormsOrderVersionTracker(_order, txtDateOrderChanged, Me)
    End Sub

    ''' <summary>
    ''' Validation compares the order with the tracked version; when the helper returns a cart URL
    ''' the customer is sent back to the cart instead of confirming a stale or invalid order.
    ''' </summary>
    Private Sub EnsureOrderIsOkToEdit()
        Dim validationResult = _orderValidationService.Validate(_order, _orderVersionTracker)
        Dim orderCartUrl = OrderCartUrlHelper.GetOrderCartUrlFromOrderValidationResult(validationResult, IsPrimaryLanguage)

        If orderCartUrl IsNot Nothing Then
            Response.Redirect(orderCartUrl)
        End If
    End Sub

    ''' <summary>
    ''' Runs after Load, so _order, _paymentMethods and Model are already populated. Delivery
    ''' details are saved to the order before the confirm fields are validated, so validation sees
    ''' the posted address.
    ''' </summary>
    Private Sub OnNextClick(ByVal sender As Object, ByVal e As EventArgs) Handles [next].ServerClick
        ' Clears bank display data that a payment attempt may have left in session.
        Session("BankDisplayDataXml") = Nothing
        Dim orderRequiresDeliveryInformation As Boolean = _orderService.OrderRequiresDeliveryInformation(_order)

        If orderRequiresDeliveryInformation Then
            Dim delivery As OrderDelivery = _order.OrderDelivery
            PopulateOrderDeliveryFromFormPost(delivery)
            _orderConcessionService.UpdateDeliveryDetails(_order, delivery)
        End If

        Dim confirmOrderFields As New ConfirmOrderFields
        PopulateConfirmFieldsFromFormPost(confirmOrderFields)

        If confirmOrderFields.IsPayOnPickup Then
            ' We need to finalise the order here rather than handing control over to it to the payment process
            ' which will either redirect to a payment page or will let you in to pay but then the user will
            ' be able to resume the order once it's back from pay on pickup to add extra concessions for it
            _orderConfirmService.FinaliseOrderBeforePayments(_order, _orderVersionTracker, True)
        End If

        ' On failure the posted fields are put back into the model so the form re-renders with
        ' what the customer typed, together with the message.
        Dim validationResult = _orderConfirmService.Validate(_order, confirmOrderFields)
        If Not validationResult.IsValid Then
            Model.ErrorMessage = GetConfirmOrderValidationMessage(validationResult.ValidationError)
            Model.ConfirmOrderFields = confirmOrderFields
            Exit Sub
        End If

        ' Built before the payment process starts, because an externally hosted payment needs to
        ' know where to send the customer back.
        Dim webVpmReturnUrl As String = GetWebVpmReturnUrl(_order, Request)

        Dim paymentStartProcessResult = _orderConfirmService.StartPaymentProcess(_order, confirmOrderFields, _paymentMethods, webVpmReturnUrl, IsPrimaryLanguage, _orderVersionTracker)
        If Not paymentStartProcessResult.Succeeded Then
            SetProcessStartPaymentError(paymentStartProcessResult)
            Exit Sub
        End If

        ' Only these three process types are handled; any other value leaves the page to re-render
        ' without a redirect.
        Select Case paymentStartProcessResult.PaymentProcessType
            Case PaymentProcessType.ExternallyHostedPaymentRequired
                Response.Redirect(paymentStartProcessResult.ExternallyHostedPaymentUrl)

            Case PaymentProcessType.VistaHostedPaymentRequired
                Response.Redirect(TicketingUrls.GetPaymentUrl(IsPrimaryLanguage))

            Case PaymentProcessType.PaymentNotRequired
                ' No redirect payment is needed here, so the order is completed in this request
                ' and the result decides the next page.
                Dim paymentResult = _orderPaymentService.CompleteOrderWithNonRedirectPayment(_order, _cinema, confirmOrderFields, _orderVersionTracker, IsPrimaryLanguage)

                If Not paymentResult.IsSuccessful Then
                    Model.PaymentErrorMessage = PaymentUtilities.GetPaymentErrorTextFromResult(paymentResult)
                    PopulateConfirmOrderFields() ' repopulate this to reflect the any changes the user has made to the pay on pickup flag
                    Exit Sub
                End If

                ' capture the loyalty points balance update message which will be shown on the order summary page
                If Not String.IsNullOrEmpty(paymentResult.LoyaltyPointsBalanceUpdateString) Then
                    Session.Add("txtLtyBalances", paymentResult.LoyaltyPointsBalanceUpdateString)
                End If

                ' Stored scaled down by 100 for the summary page: a CardBalance of 2550 is stored
                ' as 25.5. A zero or negative balance is not stored.
                If paymentResult.CardBalance > 0 Then
                    Session.Add("txtCardBalance", paymentResult.CardBalance / 100)
                End If

                ' The purchase type picks the destination: loyalty points orders go to loyalty
                ' pages, everything else to the booking confirmation.
                Dim orderPurchaseType = _orderService.GetOrderPurchaseType(_order)

                If orderPurchaseType = OrderPurchaseType.LoyaltyPointsCompleteOrder Then

                    ' The member is checked by member and club id only, so the account state can
                    ' decide between activation and sign-in.
                    Dim validateCredentialsRequest = New ValidateCredentialsRequest With {
                        .MemberId = _order.LoyaltyMember.MemberID,
                        .ClubId = _order.LoyaltyMember.ClubID
                    }

                    Dim validateCredentialsResponse As ValidateCredentialsResponse = _authenticationService.ValidateCredentials(validateCredentialsRequest)
                    Dim redirectUrl As String

                    ' An account that still needs activation gets a new activation code recorded
                    ' and is sent to the activation page instead of being signed in.
                    If validateCredentialsResponse.AccountRequiresActivation Then
                        Dim activationCode As String = visLoyaltyUtility.GetLoyaltyActivationCode()

                        ' The data services object is disposed right after the single call inside
                        ' the With block.
                        With visUtilities.GetDataServices()
                            .CreateLoyaltyMemberActivation(_order.LoyaltyMember.MemberID, False, activationCode, "")
                            .Dispose()
                        End With

                        redirectUrl = BrowsingUrls.GetLoyaltyActivationRequiredPageUrl()
                    Else

                        ' Signs the validated member in, with the expiry date returned by
                        ' validation.
                        _authenticationService.SignIn(New SignInRequest With {
                            .ValidatedMember = validateCredentialsResponse.ValidatedMember,
                            .SessionExpiryDate = validateCredentialsResponse.ValidatedMemberSessionExpiryDate
                        })

                        redirectUrl = BrowsingUrls.GetLoyaltyHomePageUrl(False, True)
                    End If

                    Response.Redirect(redirectUrl)

                ElseIf orderPurchaseType = OrderPurchaseType.LoyaltyPointsTransactionOnly Then

                    Response.Redirect(BrowsingUrls.GetLoyaltyHomePageUrl(False, True))

                Else

                    ' The booking number is passed through InvokeNum before it becomes part of the
                    ' confirmation URL.
                    Response.Redirect(TicketingUrls.GetConfirmationUrl(_order.CinemaId, visUtilities.InvokeNum("SET_NUM", Convert.ToString(_order.BookingNumber)), True))
                End If
        End Select
    End Sub

    Private Sub OnContinueShoppingClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles continueShopping.ServerClick
        ' Leaves the order in progress and returns to the cinema details page for the same user
        ' session.
        Response.Redirect(InternetTicketing.Infrastructure.Routing.BrowsingUrls.GetCinemaDetailsUrl(_cinema.ID, IsPrimaryLanguage, _order.UserSessionId))
    End Sub

    ''' <summary>
    ''' Cancels using both the order fetched by user session id and the order loaded on this page.
    ''' The Output status from that fetch is not checked here, unlike GetOrder.
    ''' </summary>
    Private Sub OnCancelClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles cancelOrder.ServerClick
        Dim Output As String = Nothing
        Dim userSessionId As String = UserSessionService.GetUserSessionId()

        ' Cancel the order
        _orderDomainService.CancelOrder(visUtilities.GetOrder(userSessionId, Output), _order)

        ' Redirects to the page that ends the user session once the order is cancelled.
        Response.Redirect("~/CancelUserSession.aspx")
    End Sub

    ''' <summary>
    ''' Fetches the session's order through the web client; a missing order or any status other than
    ''' "OK" throws, so callers never get a failed order.
    ''' </summary>
    Private Function GetOrder() As Vista.Connect.WebClient.Order
        Dim Output As String = Nothing
        Dim userSessionId As String = UserSessionService.GetUserSessionId()

        Dim order As Vista.Connect.WebClient.Order = visUtilities.GetOrder(userSessionId, Output)

        If order Is Nothing OrElse Not Output = "OK" Then
            Throw New Exception("Error getting local order.")
        End If

        Return order
    End Function

    Private Sub LoadOrder()
        _order = LoadInProgressOrder()

        ' Ticket orders need a current session, and the first session is used when none is set.
        ' Sessions must then hold at least one entry, since First throws on an empty sequence.
        If Not _order.CurrentSessionId.HasValue AndAlso Not _order.IsOnlineShopOrder Then
            _order.CurrentSessionId = _order.Sessions.First.Id
        End If
    End Sub

    Private Sub LoadCinema()
        _cinema = _cinemaService.GetById(_order.CinemaId)
    End Sub

    Private Sub LoadPaymentMethods()
        _paymentMethods = _orderPaymentService.GetPaymentMethodsForOrder(_order)
    End Sub

    ''' <summary>
    ''' Builds the full render model on every request; the click handlers may change parts of it
    ''' afterwards.
    ''' </summary>
    Private Sub LoadViewModel()
        Dim orderRequiresDeliveryInformation As Boolean = _orderService.OrderRequiresDeliveryInformation(_order)

        Model = New ConfirmViewModel()
        ' SMS confirmation is always turned off in the model, whatever is posted.
        Model.IsSmsConfirmationEnabled = False
        ' Multi-session ordering is offered only for ticket orders and only when configuration
        ' allows it.
        Model.IsMultiSessionAllowed = Not _order.IsOnlineShopOrder AndAlso InternetTicketingConfigurationService.AllowMultiSessionOrders
        Model.FieldMetadata = _confirmOrderFieldConfigService.GetConfirmOrderFieldsMetadata(_order.LoyaltyMember)
        Model.PaymentMethods = _paymentMethods
        Model.DisplayPostageDetails = orderRequiresDeliveryInformation
        Model.DisplayGiftWrappingDetails = _order.IsOnlineShopOrder AndAlso _giftStoreSettings.AllowGiftWrapping

        ' Address metadata is supplied whenever delivery is needed, but saved address values are
        ' filled only if the order already has an OrderDelivery.
        If Model.DisplayPostageDetails Then
            Model.Shop = New ShopViewModel
            Model.Shop.DeliveryAddressMetaData = _orderDeliveryAddressFieldConfigService.GetDeliveryFieldsMetadata()
            Model.Shop.BillingAddressMetaData = _orderDeliveryAddressFieldConfigService.GetBillingFieldsMetadata()

            Dim delivery As OrderDelivery = _order.OrderDelivery
            If delivery IsNot Nothing Then
                Model.Shop.IsGiftWrapped = delivery.IsGiftWrapped
                Model.Shop.GiftMessage = delivery.GiftMessage
                Model.Shop.DeliveryAddressFields = delivery.DeliveryAddress
                Model.Shop.BillingAddressFields = delivery.BillingAddress
            End If
        End If

        Dim loyaltyMember As LoyaltyMember = _order.LoyaltyMember
        If loyaltyMember IsNot Nothing Then
            ' The balance is set only for gift card members; otherwise the model gets Nothing.
            Model.GiftCardBalance = IIf(loyaltyMember.GiftCard, loyaltyMember.GiftCardBalance, Nothing)
            Model.LoyaltyCardNumber = loyaltyMember.CardNumber
        End If

        PopulateConfirmOrderFields()
    End Sub

    ''' <summary>
    ''' Reloads the confirm fields from the order itself, discarding posted values; also called
    ''' after a failed payment so the pay on pickup flag matches the order.
    ''' </summary>
    Private Sub PopulateConfirmOrderFields()
        Model.ConfirmOrderFields = _orderConfirmService.GetConfirmOrderFieldsForOrder(_order)
    End Sub

    ''' <summary>
    ''' The False flag is the first-display finalise; OnNextClick passes True when pay on pickup is
    ''' chosen.
    ''' </summary>
    Private Sub FinaliseOrderForPayments()
        _orderConfirmService.FinaliseOrderBeforePayments(_order, _orderVersionTracker, False)
    End Sub

    ''' <summary>
    ''' Expects the order's delivery and billing address objects to exist already; it only
    ''' overwrites their properties.
    ''' </summary>
    Private Sub PopulateOrderDeliveryFromFormPost(orderDelivery As OrderDelivery)
        ' A checked checkbox posts "on" and an unchecked one posts nothing, so any other value
        ' counts as not gift wrapped.
        orderDelivery.IsGiftWrapped = Request.Form("is-gift-wrapped") = "on"
        orderDelivery.GiftMessage = Request.Form("gift-message")

        orderDelivery.DeliveryAddress.Name = Request.Form("delivery-name")
        orderDelivery.DeliveryAddress.CompanyName = Request.Form("delivery-company")
        orderDelivery.DeliveryAddress.Address1 = Request.Form("delivery-address1")
        orderDelivery.DeliveryAddress.Address2 = Request.Form("delivery-address2")
        orderDelivery.DeliveryAddress.Address3 = Request.Form("delivery-address3")
        orderDelivery.DeliveryAddress.Town = Request.Form("delivery-town")
        orderDelivery.DeliveryAddress.Country = Request.Form("delivery-country")
        orderDelivery.DeliveryAddress.Postcode = Request.Form("delivery-postcode")
        orderDelivery.DeliveryAddress.PhoneNumber = Request.Form("delivery-phone")
        orderDelivery.DeliveryAddress.Email = Request.Form("delivery-email")

        ' Empty delivery name, email or phone fall back to the main contact fields, so a customer
        ' who fills only the contact section still gets a usable delivery address.
        If String.IsNullOrEmpty(orderDelivery.DeliveryAddress.Name) Then
            orderDelivery.DeliveryAddress.Name = Request.Form("name")
        End If

        If String.IsNullOrEmpty(orderDelivery.DeliveryAddress.Email) Then
            orderDelivery.DeliveryAddress.Email = Request.Form("email")
        End If

        If String.IsNullOrEmpty(orderDelivery.DeliveryAddress.PhoneNumber) Then
            orderDelivery.DeliveryAddress.PhoneNumber = Request.Form("phone")
        End If
        ' When billing matches delivery the billing address is copied from the already completed
        ' delivery address, fallbacks included; otherwise the separate billing fields are read.
        If Request.Form("billing-same-as-delivery") = "on" Then
            orderDelivery.BillingAddress.CopyFrom(orderDelivery.DeliveryAddress)
        Else
            orderDelivery.BillingAddress.Name = Request.Form("billing-name")
            orderDelivery.BillingAddress.CompanyName = Request.Form("billing-company")
            orderDelivery.BillingAddress.Address1 = Request.Form("billing-address1")
            orderDelivery.BillingAddress.Address2 = Request.Form("billing-address2")
            orderDelivery.BillingAddress.Address3 = Request.Form("billing-address3")
            orderDelivery.BillingAddress.Town = Request.Form("billing-town")
            orderDelivery.BillingAddress.Country = Request.Form("billing-country")
            orderDelivery.BillingAddress.Postcode = Request.Form("billing-postcode")
            orderDelivery.BillingAddress.PhoneNumber = Request.Form("billing-phone")
            orderDelivery.BillingAddress.Email = Request.Form("billing-email")
        End If
    End Sub

    ''' <summary>
    ''' Browsers omit unchecked checkboxes, so each flag is set only when its field was posted;
    ''' otherwise it keeps its default.
    ''' </summary>
    Private Sub PopulateConfirmFieldsFromFormPost(fields As ConfirmOrderFields)
        fields.Name = Request.Form("name")
        fields.Email = Request.Form("email")
        fields.Phone = Request.Form("phone")

        If Request.Form("sms-confirmation-opt-in") IsNot Nothing Then
            fields.SendSMSConfirmation = Request.Form("sms-confirmation-opt-in").Equals("on", StringComparison.OrdinalIgnoreCase)
        End If

        fields.MobileMake = Request.Form("mobile-make")
        fields.MobileModel = Request.Form("mobile-model")
        fields.PickupComments = Request.Form("pickup-comments")

        If Request.Form("is-loyalty-member") IsNot Nothing Then
            fields.IsLoyaltyMember = Request.Form("is-loyalty-member").Equals("on", StringComparison.OrdinalIgnoreCase)
            fields.LoyaltyCardNumber = Request.Form("loyalty-card-number")
        End If

        If Request.Form("terms-conditions-agree") IsNot Nothing Then
            fields.AgreeToTerms = Request.Form("terms-conditions-agree").Equals("on", StringComparison.OrdinalIgnoreCase)
        End If

        ' Payment details are read only when payment is required, so free orders carry no payment
        ' method.
        If _paymentMethods.PaymentIsRequired Then
            SetFieldsPaymentMethod(fields)

            If fields.IsLoyaltyCardPayment Then
                fields.CardNumber = Request.Form("card-number")
            ElseIf fields.IsGiftCardPayment Then
                fields.CardNumber = Request.Form("gift-card-number")
            ElseIf fields.IsCardWalletPayment Then
                Dim cardIdToPayWith = Request.Form("card-in-wallet")
                ' Matches the posted token against the wallet cards shown on the page: no match
                ' gives Nothing, and more than one match makes SingleOrDefault throw.
                Dim walletCardToPayWith = Model.PaymentMethods.CardWallets.SingleOrDefault(Function(w) w.AccessToken = cardIdToPayWith)
                fields.CardWalletToPayWith = walletCardToPayWith
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets at most one payment flag or redirect method on the fields.
    ''' </summary>
    Private Sub SetFieldsPaymentMethod(fields As ConfirmOrderFields)
        Dim paymentMethods As PaymentMethods = Model.PaymentMethods

        ' With a single method there is no choice to post, and the flag is chosen in fixed
        ' precedence: pay on pickup, then the first externally hosted method, loyalty balance,
        ' gift card, and hosted card capture last.
        If _paymentMethods.HasSinglePaymentMethod Then
            If paymentMethods.IsPayOnPickupAllowed Then
                fields.IsPayOnPickup = True
            ElseIf paymentMethods.ExternallyHostedPaymentMethods.Any Then
                fields.WebRedirectPaymentMethod = paymentMethods.ExternallyHostedPaymentMethods.First()
            ElseIf _paymentMethods.LoyaltyBalanceAsPayTypeAllowed Then
                fields.IsLoyaltyCardPayment = True
            ElseIf _paymentMethods.GiftCardPaymentsAreAllowed Then
                fields.IsGiftCardPayment = True
            Else
                fields.IsVistaHostedPayment = True
            End If
        Else
            ' With several methods the posted radio value decides. If nothing was posted no method
            ' is set, and the confirm validation runs on fields with no payment choice.
            Dim selectedPaymentMethod As String = Request.Form("payment-method")

            If selectedPaymentMethod Is Nothing Then
                Exit Sub
            End If

            If selectedPaymentMethod.Equals("vista-card-capture", StringComparison.OrdinalIgnoreCase) Then
                fields.IsVistaHostedPayment = True
            ElseIf selectedPaymentMethod.Equals("pay-on-pickup", StringComparison.OrdinalIgnoreCase) Then
                fields.IsPayOnPickup = True
            ElseIf selectedPaymentMethod.Equals("card-wallet", StringComparison.OrdinalIgnoreCase) Then
                fields.IsCardWalletPayment = True
            ElseIf selectedPaymentMethod.Equals("gift-card", StringComparison.OrdinalIgnoreCase) Then
                ' Both gift card sub-options, including an empty value, set the same flag; any
                ' other sub-option value sets nothing.
                Dim giftCardOptionPaymentMethod As String = Request.Form("payment-method-gift-card")

                If String.IsNullOrEmpty(giftCardOptionPaymentMethod) OrElse giftCardOptionPaymentMethod.Equals("gift-card-other") Then
                    ' website gift card or a voucher number (card type 7, or card type 3 of subtype 6) - will be established when external end-payment process is invoked
                    fields.IsGiftCardPayment = True
                ElseIf giftCardOptionPaymentMethod.Equals("loyalty-gift-card", StringComparison.OrdinalIgnoreCase) Then
                    ' this is a card type 3, subtype 5 card - will be established when external end-payment process is invoked
                    fields.IsGiftCardPayment = True
                End If
            ElseIf selectedPaymentMethod.Equals("loyalty-points-payment", StringComparison.OrdinalIgnoreCase) Then
                fields.IsLoyaltyCardPayment = True
            Else
                ' Any value not matched above is taken as the identifier of an externally hosted
                ' payment method.
                fields.WebRedirectPaymentMethod = selectedPaymentMethod
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds an absolute return URL. Example: with no configured SiteDomain and ApplicationPath
    ''' "/app", it becomes the request's scheme and authority followed by
    ''' "/app/visWebPaymentFinish.aspx?userId=&lt;session&gt;&amp;visLang=1".
    ''' </summary>
    Private Function GetWebVpmReturnUrl(order As Vista.Connect.Order, httpRequest As HttpRequest) As String
        Dim returnUrl As String = visConfigSettings.SiteDomain

        ' An empty configured domain falls back to the scheme and authority of the current
        ' request.
        If String.IsNullOrEmpty(returnUrl) Then
            returnUrl = httpRequest.Url.GetLeftPart(UriPartial.Authority)
        End If

        Dim url As New System.Text.StringBuilder()

        ' A configured domain without a scheme gets the current request's scheme in front of it.
        If Not returnUrl.Contains("://") Then
            url.Append(httpRequest.Url.Scheme)
            url.Append("://")
        End If

        url.Append(returnUrl)
        url.Append(httpRequest.ApplicationPath)

        ' A root ApplicationPath is already "/", so the slash is added only for a virtual
        ' directory such as "/app".
        If Not httpRequest.ApplicationPath.EndsWith("/") Then
            url.Append("/")
        End If

        url.Append("visWebPaymentFinish.aspx")
        url.AppendFormat("?userId={0}", order.UserSessionId)
        ' The language flag is "1" for the primary language and "2" otherwise.
        url.AppendFormat("&visLang={0}", If(IsPrimaryLanguage, "1", "2"))

        Return url.ToString()
    End Function

    Private Sub SetupCartControl()
        Cart.Order = _order

        ' Shop orders render the cart for resuming concessions; ticket orders render the confirm
        ' layout.
        If _order.IsOnlineShopOrder Then
            Cart.RenderMode = CartControl.Mode.ResumeConcessions
        Else
            Cart.RenderMode = CartControl.Mode.ConfirmOrder
        End If
    End Sub

    ''' <summary>
    ''' Shop orders have no countdown. For ticket orders the web client order is continued and its
    ''' LastUpdated time is given to both the version tracker and the timer, so the timeout is
    ''' measured from the same moment the tracker records.
    ''' </summary>
    Private Sub SetupCountdownControl()
        If _order.IsOnlineShopOrder Then
            CountdownTimer.Visible = False
            Exit Sub
        End If

        Dim webApiOrder = GetOrder()
        webApiOrder.TransContinue()
        _orderVersionTracker.SetClientOrderLastUpdatedTime(webApiOrder.LastUpdated)

        Dim timer As New OrderTimeTracker
        timer.StartTime = webApiOrder.LastUpdated
        ' The limit is in seconds and counts from StartTime; when it runs out the control goes to
        ' the booking timeout page.
        timer.TimeLimit = _clientApplicationConfigurationService.OrderTimeLimitInSeconds
        CountdownTimer.OrderTimeTracker = timer
        CountdownTimer.TimeoutUrl = TicketingUrls.GetTimeoutUrl(TimeoutPageModes.Book, IsPrimaryLanguage)
    End Sub

    ''' <summary>
    ''' Shop orders show no breadcrumb. For ticket orders the seating step is hidden when manual
    ''' seat selection is off or the current session has no allocated seating.
    ''' </summary>
    Private Sub SetupBreadcrumbControl()
        If _order.IsOnlineShopOrder Then
            BreadcrumbControl.Visible = False
            Exit Sub
        End If

        Dim breadcrumbOptions = UIUtilities.GetBreadcrumbOptions(_cinema, IsPrimaryLanguage)

        If Not _clientApplicationConfigurationService.EnableManualSeatSelection Then
            breadcrumbOptions.HideSeating = True
        Else
            ' NOTE: I'm not sure if this is the correct interpretation of each type of session allowing seat allocation... 
            ' If there are performance hits you can disregard this and revert to AllocatedSeating considering only the
            ' current session being edited
            Dim currentSession As Vista.Connect.Session = _sessionRepository.GetSessionForCinema(_order.CurrentSessionId, _order.CinemaId)
            breadcrumbOptions.HideSeating = Not currentSession.IsAllocatedSeating
        End If

        ' Seating stays enabled if the current session allows seat selection or seat-first
        ' ordering is on; for example, with neither, the seating step is disabled.
        breadcrumbOptions.DisableSeating = Not (_order.CurrentSession.IsSeatSelectionAvailable OrElse _clientApplicationConfigurationService.EnableSeatFirstOrdering)

        BreadcrumbControl.Breadcrumb = New Breadcrumb(4, breadcrumbOptions)
    End Sub

    ''' <summary>
    ''' Unavailable unpaid bookings get their own message; every other start failure gets the
    ''' generic confirm error.
    ''' </summary>
    Private Sub SetProcessStartPaymentError(paymentStartProcessResult As StartPaymentProcessResult)
        If paymentStartProcessResult.UnpaidBookingsNoLongerAvailable Then
            Model.ErrorMessage = Localisation.Confirm.UnpaidBookingsNoLongerAllowed
        Else
            Model.ErrorMessage = Localisation.Confirm.ConfirmOrderErrors
        End If
    End Sub

    ''' <summary>
    ''' Throws on a Nothing result. A banned member gets the ban message with its three
    ''' placeholders; a value missing from the result becomes an empty string.
    ''' </summary>
    Private Function GetConfirmOrderValidationMessage(result As Vista.Connect.Services.OrderConfirmValidationResult) As String
        If result Is Nothing Then
            Throw New ArgumentException("Cannot display validation message when OrderConfirmValidationResult is nothing.")
        End If

        If result.LoyaltyMemberIsBannedFromMakingUnpaidBookings Then
            Dim LoyaltyThresholdNumberOfUncollectedUnpaidBookings = String.Empty
            If result.LoyaltyThresholdNumberOfUncollectedUnpaidBookings.HasValue Then
                LoyaltyThresholdNumberOfUncollectedUnpaidBookings = result.LoyaltyThresholdNumberOfUncollectedUnpaidBookings.Value.ToString()
            End If

            Dim LoyaltyLimitInDaysForUncollectedUnpaidBookings As String = String.Empty
            If result.LoyaltyLimitInDaysForUncollectedUnpaidBookings.HasValue Then
                LoyaltyLimitInDaysForUncollectedUnpaidBookings = result.LoyaltyLimitInDaysForUncollectedUnpaidBookings.Value.ToString()
            End If

            Dim LoyaltyMemberIsBannedFromMakingUnpaidBookingsUntil As String = String.Empty
            If result.LoyaltyMemberIsBannedFromMakingUnpaidBookingsUntil.HasValue Then
                ' The ban end date is shown through the page's formatter, not the default ToString
                ' format.
                LoyaltyMemberIsBannedFromMakingUnpaidBookingsUntil = Formatter.FormatDate(result.LoyaltyMemberIsBannedFromMakingUnpaidBookingsUntil.Value)
            End If

            Return String.Format(Localisation.Confirm.LoyaltyMemberIsBannedFromMakingUnpaidBookings, _
                                 LoyaltyThresholdNumberOfUncollectedUnpaidBookings, _
                                 LoyaltyLimitInDaysForUncollectedUnpaidBookings, _
                                 LoyaltyMemberIsBannedFromMakingUnpaidBookingsUntil)
        End If

        If result.LoyaltyMembershipNotFoundForCardNumber Then
            Return Localisation.Confirm.LoyaltyMembershipNotFoundForCardNumber
        End If

        ' if these validations haven't already been made the check when the order is being confirmed 
        ' the error message above will be displayed to inform the customer they have entered an incorrect card number
        Return Nothing
    End Function

    Protected Overrides Function GetPagePath() As String
        Throw New NotImplementedException()
    End Function

End Class
