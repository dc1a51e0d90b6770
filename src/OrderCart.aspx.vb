' Renders the current user's cart as a read-only cart control with an order countdown, a message
' chosen from the query string, and Add show, Cancel and Checkout buttons. On load it requires the
' web-client order, and an exception ends the request if it can't be read. It also loads the
' fuller in-progress order with its tickets, concessions, loyalty member and, for online shop
' orders, deliveries. SetCountdownVisibility may cancel a timed-out order and clears _allowCancel
' and _allowCheckout, which InitButtons then reads, so the load steps must keep their order.
Imports System.Web.UI
Imports Ninject
Imports InternetTicketing.Controls.WebForms
Imports InternetTicketing.Domain
Imports InternetTicketing.Domain.Services
Imports Vista.Web
Imports Vista.Connect.Services
Imports Vista.Connect.Repositories
Imports Vista.Connect.WebClient
Imports InternetTicketing.Infrastructure.Security
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports visUtilities
Imports InternetTicketing.Domain.Entities

Public Class OrderCart
    Inherits Page

#Region "Private Fields"

    Private ReadOnly _logger As Vista.Web.ILogger = Vista.Web.DependencyModule.Kernel.Get(Of Vista.Web.ILogger)
    Private ReadOnly _orderRepository As IOrderRepository = Vista.Web.DependencyModule.Kernel.Get(Of IOrderRepository)
    Private ReadOnly _orderTicketRepository As IOrderTicketRepository = Vista.Web.DependencyModule.Kernel.Get(Of IOrderTicketRepository)
    Private ReadOnly _orderConcessionRepository As IOrderConcessionRepository = Vista.Web.DependencyModule.Kernel.Get(Of IOrderConcessionRepository)
    Private ReadOnly _loyaltyMemberRepository As Vista.Connect.Repositories.ILoyaltyMemberSessionRepository = Vista.Web.DependencyModule.Kernel.Get(Of Vista.Connect.Repositories.ILoyaltyMemberSessionRepository)()
    Private ReadOnly _orderDomainService As OrderDomainService = Vista.Web.DependencyModule.Kernel.Get(Of OrderDomainService)
    Private ReadOnly _userLanguageService As IUserLanguageService = Vista.Web.DependencyModule.Kernel.Get(Of IUserLanguageService)()
    Private ReadOnly _internetTicketingConfigService As IInternetTicketingConfigurationService = Vista.Web.DependencyModule.Kernel.Get(Of IInternetTicketingConfigurationService)()

    Private ReadOnly _userSessionService As Vista.Connect.Services.IUserSessionService = Vista.Web.DependencyModule.Kernel.Get(Of IUserSessionService)()
    Private ReadOnly _orderDeliveryRepository As IOrderDeliveryRepository = Vista.Web.DependencyModule.Kernel.Get(Of IOrderDeliveryRepository)()


    Private ReadOnly _formsAuthentication As IFormsAuthentication = Vista.Web.DependencyModule.Kernel.Get(Of IFormsAuthentication)()

    ''' <summary>
    ''' Parsed from the cartmessage query value by InitQueryParams; when the value is missing or
    ''' matches no enum name or number, TryParse leaves the enum's default value.
    ''' </summary>
    Private _cartMessageCode As CartMessage

    ''' <summary>
    ''' This is the order as specified by the WebClient. It doesn't contain ticket/concession objects. They are contained in a separate object. see _Order
    ''' </summary>
    ''' <remarks></remarks>
    Private _webClientOrder As Order
    ''' <summary>
    ''' Both flags start True and are only cleared, by SetCountdownVisibility; InitButtons hides the
    ''' matching buttons and also uses _allowCheckout to decide on Add show.
    ''' </summary>
    Private _allowCancel As Boolean = True
    Private _allowCheckout As Boolean = True 'Default to true. We will set this to false if the order cannot go through checkout.

    ''' <summary>
    ''' This object contains a complete representation of the order. It contains the WebClient order as well as order tickets and concessions.
    ''' </summary>
    ''' <remarks></remarks>
    Private _order As Vista.Connect.Order

#End Region

#Region "Page Controls"

    ''' <summary>
    '''   frmOrderCart control.
    ''' </summary>
    ''' <remarks>
    '''   Auto-generated field.
    '''   To modify move field declaration from designer file to code-behind file.
    ''' </remarks>
    Protected WithEvents frmOrderCart As HtmlForm

    Protected WithEvents countdownTimer As CountdownControl

    Protected WithEvents Cart As CartControl

    Protected WithEvents lblMessageText As Label

    Protected WithEvents ibtnAddShow As HtmlButton

    Protected WithEvents ibtnCancelOrder As HtmlButton

    Protected WithEvents ibtnCheckout As HtmlButton

#End Region

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' GetOrder must run before SetCountdownVisibility, which reads _webClientOrder. LoadOrder must
    ''' run before it and before SetupCartControl, which read _order. SetCountdownVisibility must
    ''' come before InitButtons because it clears the button flags, and it can cancel the order and
    ''' leave _order as Nothing for the cart.
    ''' </summary>
    Private Sub OnPageLoad(sender As Object, e As EventArgs) Handles Me.Load
        InitQueryParams()

        lblMessageText.Visible = False

        GetOrder()
        LoadOrder()

        SetCountdownVisibility()
        SetupCartControl()

        Dim message As String = GetMessageToDisplayAndSetButtonVisibility()
        DisplayMessage(message)

        InitButtons()
    End Sub

    Private Sub SetCountdownVisibility()
        ' AndAlso binds tighter than OrElse, so this reads (cinema set and at least one session)
        ' or an online shop order; _order?. gives Nothing when there is no in-progress order,
        ' which counts as false. For example, a cinema order with two sessions shows the timer,
        ' while an order with no cinema ID shows it only if it is an online shop order.
        If _webClientOrder.CinemaID <> "" AndAlso _webClientOrder.Sessions.Count > 0 OrElse _order?.IsOnlineShopOrder Then 'We have details, so try to show timer.
            ' Once payment has started, only the timer is hidden and the buttons keep their
            ' defaults.
            If _order.PaymentStarted Then
                HideCountdown()
            Else
                If Not CountDown() Then
                    ' A timed-out order is left alone when the page was opened with the
                    ' payment-in-progress message; otherwise it is cancelled and both buttons are
                    ' switched off.
                    If _cartMessageCode <> CartMessage.CART_PAYMENT_IN_PROGRESS Then
                        'Cancel order
                        CancelOrder()
                        HideCountdown()
                        _allowCancel = False
                        _allowCheckout = False
                    End If

                End If
            End If

        Else 'Otherwise, hide timer and order buttons.
            HideCountdown()
            _allowCancel = False
            _allowCheckout = False
        End If
    End Sub

    ''' <summary>
    ''' Only the three handled codes map to localised text; any other code returns Nothing, and
    ''' DisplayMessage then shows an empty label.
    ''' </summary>
    Private Function GetMessageToDisplayAndSetButtonVisibility() As String
        Dim errorMessage As String = Nothing

        Select Case _cartMessageCode
            Case CartMessage.CART_PAYMENT_IN_PROGRESS
                errorMessage = InternetTicketing.Infrastructure.Localisation.OrderCart.PaymentInProgress
            Case CartMessage.CART_CINEMA_NOT_IN_ORDER
                errorMessage = InternetTicketing.Infrastructure.Localisation.OrderCart.CinemaNotInOrder
            Case CartMessage.CART_ORDER_MODIFIED
                errorMessage = InternetTicketing.Infrastructure.Localisation.OrderCart.OrderModified
        End Select
        Return errorMessage
    End Function

    Private Sub HideCountdown()
        countdownTimer.Visible = False
    End Sub

    ''' <summary>
    ''' With no in-progress order for the session, _order stays Nothing, which is why later steps
    ''' read it through ?.. Otherwise the same order object is filled in place with tickets,
    ''' concessions, the loyalty member for the signed-in context and, only for online shop orders,
    ''' deliveries.
    ''' </summary>
    Private Sub LoadOrder()
        Dim anyOrder As Vista.Connect.Order = Nothing
        Dim userSessionID As String = _userSessionService.GetUserSessionId()

        anyOrder = _orderRepository.GetInProgressOrder(_userSessionService.GetUserSessionId())
        If Not anyOrder Is Nothing Then
            _orderTicketRepository.LoadTicketsForOrder(anyOrder)
            _orderConcessionRepository.LoadConcessionsForOrder(anyOrder)
            Dim loyaltyMemberContext = _formsAuthentication.GetLoyaltyMemberContext(userSessionID)
            _loyaltyMemberRepository.LoadLoyaltyMemberForOrder(anyOrder, loyaltyMemberContext)
            If anyOrder.IsOnlineShopOrder Then
                _orderDeliveryRepository.LoadDeliveriesForOrder(anyOrder)
            End If
        End If

        _order = anyOrder
    End Sub

    Private Sub SetupCartControl()
        Cart.Order = _order
        ' A missing order, or one that is not an online shop order, renders in AdmitOneCheckout
        ' mode.
        Cart.RenderMode = If(_order?.IsOnlineShopOrder, CartControl.Mode.OnlineStoreCheckout, CartControl.Mode.AdmitOneCheckout)
        Cart.Readonly = True
    End Sub

    Private Sub InitQueryParams()

        System.Enum.TryParse(Request.QueryString("cartmessage"), _cartMessageCode)

    End Sub

    Private ReadOnly Property IsPrimaryLanguage() As Boolean
        Get
            Return _userLanguageService.IsPrimaryLang()
        End Get
    End Property

    Private Sub InitButtons()

        If Not _allowCancel Then
            ibtnCancelOrder.Visible = False
        End If

        If Not _allowCheckout Then
            ibtnCheckout.Visible = False
        End If

        ' Add show needs checkout to be allowed, multi-session orders to be enabled in
        ' configuration, and an order that is not an online shop order.
        ibtnAddShow.Visible = _allowCheckout AndAlso _internetTicketingConfigService.AllowMultiSessionOrders AndAlso Not _order?.IsOnlineShopOrder
    End Sub

    ''' <summary>
    ''' Throws when the session ID is blank or the web-client lookup doesn't return an order with
    ''' outcome OK, so the page never goes on without _webClientOrder; the outcome text goes into
    ''' the exception message.
    ''' </summary>
    Private Sub GetOrder()
        Dim userSessionID As String = _userSessionService.GetUserSessionId()
        If (String.IsNullOrWhiteSpace(userSessionID)) Then
            Throw New Exception("User Session ID is missing. Could not retrieve an order for this customer.")
        End If

        Dim outcome As String = Nothing
        _webClientOrder = visUtilities.GetOrder(userSessionID, outcome)

        If (_webClientOrder Is Nothing) OrElse (outcome <> "OK") Then
            Throw New Exception("Could not load order. Outcome: " & outcome)
        End If
    End Sub

    ''' <summary>
    ''' The tracker counts from the web-client order's LastUpdated time over the configured limit in
    ''' seconds. The countdown control gets the same tracker and the cart-page timeout URL, and the
    ''' return value tells SetCountdownVisibility whether time has run out.
    ''' </summary>
    Private Function CountDown() As Boolean

        Dim timer As New OrderTimeTracker With {
            .StartTime = _webClientOrder.LastUpdated,
            .TimeLimit = _internetTicketingConfigService.OrderTimeLimitInSeconds
        }
        countdownTimer.OrderTimeTracker = timer
        countdownTimer.TimeoutUrl = InternetTicketing.Infrastructure.Routing.TicketingUrls.GetTimeoutUrl(InternetTicketing.Infrastructure.Routing.TimeoutPageModes.CartPage, IsPrimaryLanguage, "")

        Return timer.HasTimeLeft

    End Function

    Private Sub DisplayMessage(errorMessage As String)
        lblMessageText.Visible = True
        lblMessageText.Text = errorMessage
    End Sub


    Private Sub OnAddShowClick(sender As Object, e As EventArgs) Handles ibtnAddShow.ServerClick
        ' Sends the user to the details page of the order's cinema to pick another session.
        Response.Redirect(InternetTicketing.Infrastructure.Routing.BrowsingUrls.GetCinemasDetailsUrl(_order.CinemaId, IsPrimaryLanguage))
    End Sub

    Private Sub OnCancelOrderClick(sender As Object, e As EventArgs) Handles ibtnCancelOrder.ServerClick
        ' The order is cancelled first, and the redirect to CancelUserSession.aspx then ends the
        ' response.
        CancelOrder()

        Response.Redirect("~/CancelUserSession.aspx")

        Response.Redirect(InternetTicketing.Infrastructure.Routing.BrowsingUrls.GetHomeUrl(IsPrimaryLanguage))
    End Sub

    Private Sub OnCheckoutOutButtonClick(sender As Object, e As EventArgs) Handles ibtnCheckout.ServerClick
        ' Payment status on the web-client order is reset before the user is sent to the confirm
        ' page.
        _webClientOrder.ResetPaymentStatus()
        Response.Redirect(InternetTicketing.Infrastructure.Routing.TicketingUrls.GetConfirmUrl(IsPrimaryLanguage))
    End Sub

    ''' <summary>
    ''' Errors from the domain service are logged and swallowed so the page keeps rendering; this
    ''' includes its exception when the order can be neither cancelled nor moved for cancelling.
    ''' _order is passed ByRef, so a completed cancel sets it to Nothing and a failed one leaves it
    ''' unchanged.
    ''' </summary>
    Private Sub CancelOrder()

        Try
            _orderDomainService.CancelOrder(_webClientOrder, _order)
        Catch ex As Exception
            _logger.LogException(ex)
        End Try

    End Sub

End Class
