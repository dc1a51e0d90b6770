' Renders the order-timeout page. On the first request it looks up the user's in-progress order
' and either cancels it or, when the timeout service declines, redirects to the order cart with a
' timed-out message. The mode query value selects both the confirm button's label and where its
' click leads: shop, loyalty clubs or home. Each page instance resolves its services from the
' shared Ninject kernel.
Imports Ninject
Imports System.Globalization
Imports InternetTicketing.Infrastructure.Localisation
Imports InternetTicketing.Infrastructure.Routing
Imports Vista.Connect.Services
Imports Vista.Web

Partial Class visTimeOut
    Inherits System.Web.UI.Page

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitializeComponent()
    End Sub

    Private ReadOnly _logger As ILogger = DependencyModule.Kernel.Get(Of ILogger)()
    Private ReadOnly _userLanguageService As IUserLanguageService = DependencyModule.Kernel.Get(Of IUserLanguageService)()
    Private ReadOnly _orderService As IOrderService = DependencyModule.Kernel.Get(Of IOrderService)()
    Private ReadOnly _orderCancellationService As IOrderCancellationService = DependencyModule.Kernel.Get(Of IOrderCancellationService)()
    Private ReadOnly _orderTimeoutService As IOrderTimeoutService = DependencyModule.Kernel.Get(Of IOrderTimeoutService)()

    Protected TimeoutMessage As String
    Protected ButtonText As String

    Protected Sub New()
    End Sub

    Private Sub OnPageLoad(sender As Object, e As EventArgs) Handles Me.Load
        Try
            ' Cancellation runs only on the initial GET, so the confirm button's postback does not
            ' repeat it.
            If Not IsPostBack Then
                CancelOrder()
            End If

        Catch ex As Exception
            ' Any failure during cancellation, including a malformed timestamp, is logged and
            ' swallowed so the message and button still render.
            _logger.LogException(ex)
        End Try

        ' These run on every request, postbacks included, because the protected fields are not
        ' kept between requests.
        SetButtonText()
        TimeoutMessage = Timeout.TimeoutMessage
    End Sub

    Private Sub CancelOrder()
        Dim inProgressOrder = _orderService.GetInProgressOrder(New OrderPropertiesToLoad)

        If inProgressOrder Is Nothing Then
            Return
        End If

        Dim orderLastUpdatedTime = Me.OrderLastUpdatedTime()

        ' A missing timestamp reaches the service as Nothing, and the service decides how to treat
        ' it.
        If _orderTimeoutService.IsOrderCancellableFromTimeout(inProgressOrder, orderLastUpdatedTime) Then
            _orderCancellationService.CancelOrder(inProgressOrder.UserSessionId)
        Else
            ' Passing False avoids aborting the thread, and CompleteRequest then skips the
            ' remaining pipeline events.
            Response.Redirect(TicketingUrls.GetOrderCartUrl(OrderCartMessageModes.OrderTimedOut, IsPrimaryLanguage), False)
            Context.ApplicationInstance.CompleteRequest()
        End If
    End Sub

    Private Sub OnTimeoutConfirmServerClick(sender As Object, e As EventArgs) Handles btnTimeoutConfirm.ServerClick
        If IsInShopMode() Then
            Response.Redirect(TicketingUrls.GetOnlineShopUrl(IsPrimaryLanguage))
        ElseIf IsInLoyaltyMembershipPurchaseMode() Then
            Response.Redirect(BrowsingUrls.GetLoyaltyClubsUrl())
        Else
            Response.Redirect(BrowsingUrls.GetHomeUrl(IsPrimaryLanguage))
        End If
    End Sub

    Private Sub SetButtonText()
        ' Uses the same branch order as the click handler, so each label matches its destination;
        ' any other or missing mode falls back to home.
        If IsInShopMode() Then
            ButtonText = "Try Again"
        ElseIf IsInLoyaltyMembershipPurchaseMode() Then
            ButtonText = "Sign Up"
        Else
            ButtonText = Timeout.HomeButton
        End If
    End Sub

    Private Function IsInLoyaltyMembershipPurchaseMode() As Boolean
        Return Request.QueryString("mode") = "lty"
    End Function

    Private Function IsInShopMode() As Boolean
        Return Request.QueryString("mode") = "shop"
    End Function

    Private ReadOnly Property IsPrimaryLanguage() As Boolean
        Get
            Return _userLanguageService.IsPrimaryLang()
        End Get
    End Property

    Private Function OrderLastUpdatedTime() As DateTime?
        Dim orderLastUpdatedTimeQuery As String = Request.QueryString("orderLastUpdatedTime")

        If orderLastUpdatedTimeQuery Is Nothing Then Return Nothing

        ' The "o" round-trip pattern is required, and any other format throws FormatException.
        Return DateTime.ParseExact(Request.QueryString("orderLastUpdatedTime"), "o", CultureInfo.InvariantCulture)
    End Function
End Class
