' Base page for the ordering pages. Its constructor resolves the repositories and services from
' the Ninject kernel, and it gives derived pages shared helpers. These helpers load the
' in-progress order, the loyalty member and the session, guard sales and edits with redirects, and
' read and write JSON for AJAX calls. A request counts as an AJAX call when its query string has
' an op key; Render then writes no HTML, so any output must be written directly, as
' WriteOrderAjaxResponse does. On every load, an authenticated user's loyalty session expiry is
' extended and the forms ticket expiry is reset to match. Redirect helpers choose primary or
' alternate language URLs through IsPrimaryLanguage.
Imports InternetTicketing.Domain.Services
Imports InternetTicketing.Infrastructure.Routing
Imports InternetTicketing.Infrastructure.Security
Imports InternetTicketing.Domain
Imports Vista.Connect.Configuration
Imports Vista.Connect.Services
Imports Vista.Web
Imports Vista.Connect.Repositories
Imports Vista.Connect.Loyalty
Imports Vista.Connect.Exceptions
Imports Vista.Connect
Imports Ninject

''' <summary>
''' As per app/member master page, all pages should derive from OrderPage if able.
''' </summary>
Public MustInherit Class OrderPage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Consulted by IsAlternateLanguage when the visLang query value is not 2.
    ''' </summary>
    Private ReadOnly _userLanguageService As IUserLanguageService

    ''' <summary>
    ''' Resolves every dependency from the shared kernel rather than taking constructor parameters,
    ''' because ASP.NET Web Forms creates pages through a parameterless constructor; each field is
    ''' assigned only here and stays read-only afterwards.
    ''' </summary>
    Public Sub New()
        Me._userLanguageService = DependencyModule.Kernel.[Get](Of IUserLanguageService)()
        Me.LoyaltyMemberRepository = DependencyModule.Kernel.[Get](Of ILoyaltyMemberSessionRepository)()
        Me.FormsAuthentication = DependencyModule.Kernel.[Get](Of IFormsAuthentication)()
        Me.InternetTicketingConfigurationService = DependencyModule.Kernel.[Get](Of IInternetTicketingConfigurationService)()
        Me.UserSessionService = DependencyModule.Kernel.[Get](Of IUserSessionService)()
        Me.SeatingSettings = DependencyModule.Kernel.[Get](Of IConnectSeatingSettings)()

        Me._orderRepository = DependencyModule.Kernel.[Get](Of IOrderRepository)()
        Me._orderTicketRepository = DependencyModule.Kernel.[Get](Of IOrderTicketRepository)()
        Me._orderConcessionRepository = DependencyModule.Kernel.[Get](Of IOrderConcessionRepository)()
        Me._orderDeliveryRepository = DependencyModule.Kernel.[Get](Of IOrderDeliveryRepository)()
        Me._sessionRepository = DependencyModule.Kernel.[Get](Of ISessionRepository)()
        Me._orderDomainService = DependencyModule.Kernel.[Get](Of OrderDomainService)()
        Me._salesAvailabilityService = DependencyModule.Kernel.[Get](Of ISalesAvailabilityService)()

        Me._orderValidationService = DependencyModule.Kernel.[Get](Of IOrderValidationService)()

    End Sub

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        'useSlidingExpiration cannot ignore the timeout if set to true, this is to renew the expiration
        'The useSlidingExpiration flag is the ASP.Net authentication ticket's default behaviour to renew the
        'cookie expiry and validity as long as the page is being accessed before the authentication ticket is 
        'validated by request which happens at AcquireRequestState (page pre InIt event).
        'The default renewal iterval is 20 minutes. We should renew the expiry window of both the authentication ticket and the Loyalty Member session at the same time
        'so that the users are not forced to log out early.
        'This is set to every request on Page level to achieve maximum renewal chance.
        UpdateLoyaltySessionExpiry()
    End Sub

    Protected ReadOnly FormsAuthentication As IFormsAuthentication

    Protected ReadOnly LoyaltyMemberRepository As ILoyaltyMemberSessionRepository

    Protected ReadOnly InternetTicketingConfigurationService As IInternetTicketingConfigurationService

    Protected ReadOnly UserSessionService As IUserSessionService

    Protected ReadOnly SeatingSettings As IConnectSeatingSettings

    Private ReadOnly _sessionRepository As ISessionRepository
    Private ReadOnly _orderRepository As IOrderRepository
    Private ReadOnly _orderTicketRepository As IOrderTicketRepository
    Private ReadOnly _orderConcessionRepository As IOrderConcessionRepository
    Private ReadOnly _orderDeliveryRepository As IOrderDeliveryRepository
    Private ReadOnly _orderDomainService As OrderDomainService
    Private ReadOnly _salesAvailabilityService As ISalesAvailabilityService
    Private ReadOnly _orderValidationService As IOrderValidationService

    ''' <summary>
    ''' Only the presence of the op key matters, not its value, so even an empty op makes the
    ''' request an AJAX call and silences Render.
    ''' </summary>
    Protected Function IsAjaxMethod() As Boolean
        Return Request.QueryString.AllKeys.Contains("op")
    End Function

    ''' <summary>
    ''' Builds an app-relative URL; for example, if GetPagePath returns Seats.aspx and methodName is
    ''' save, the result is ~/Seats.aspx?op=save, with &amp;extra appended only when the override
    ''' returns a non-empty string.
    ''' </summary>
    Protected Function GetAjaxMethodUrl(methodName As String) As String
        Dim returnValue As String = String.Format("~/{0}?op={1}", GetPagePath(), methodName)

        If Not String.IsNullOrEmpty(GetQueryStringParamsForAjaxMethod(methodName)) Then
            returnValue = returnValue & "&" & GetQueryStringParamsForAjaxMethod(methodName)
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' The default adds no extra parameters; an override returns them without a leading ampersand,
    ''' because GetAjaxMethodUrl inserts it.
    ''' </summary>
    Protected Overridable Overloads Function GetQueryStringParamsForAjaxMethod(methodName As String) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends Nothing as the payload, so the JSON carries only the updated order values.
    ''' </summary>
    Protected Sub WriteEmptyOrderAjaxResponse(order As Order)
        WriteOrderAjaxResponse(Of Object)(Nothing, order)
    End Sub

    ''' <summary>
    ''' Wraps the payload together with the order's booking fee, total and serialized last-updated
    ''' time; when order is Nothing, all three values are Nothing.
    ''' </summary>
    Protected Sub WriteOrderAjaxResponse(Of T)(ajaxResponse As T, order As Order)
        Dim orderResponse = New norraNix.AjaxResponses.OrderUpdateAjaxResponse(Of T)() With {
              .response = ajaxResponse,
              .updatedOrderValues = New UpdatedOrderValues() With {
                .bookingFeeInCents = If(order IsNot Nothing, order.BookingFeeInCents, Nothing),
                .orderTotalInCents = If(order IsNot Nothing, order.TotalPrice, Nothing),
                .lastUpdatedTime = If(order IsNot Nothing, norraNix.WebFormsOrderVersionTracker.SerializeDate(order.LastUpdatedTime), Nothing)
              }
        }
        ' The serializer must be built for the closed generic wrapper type, so that the payload of
        ' type T is written with its own data contract.
        Dim serialiser As New System.Runtime.Serialization.Json.DataContractJsonSerializer(GetType(norraNix.AjaxResponses.OrderUpdateAjaxResponse(Of T)))
        serialiser.WriteObject(Response.OutputStream, orderResponse)
        ' CompleteRequest skips the later pipeline events but not the rest of the page lifecycle,
        ' so Render's op check is what keeps page HTML out of the JSON.
        Me.Context.ApplicationInstance.CompleteRequest()
    End Sub

    ''' <summary>
    ''' Expects the request body to be JSON matching the data contract of T and reads it directly
    ''' from the input stream.
    ''' </summary>
    Protected Function GetAjaxRequest(Of T)() As T
        Dim serialiser As New System.Runtime.Serialization.Json.DataContractJsonSerializer(GetType(T))
        Return DirectCast(serialiser.ReadObject(Request.InputStream), T)
    End Function

    Protected Overrides Sub Render(writer As System.Web.UI.HtmlTextWriter)
        If IsAjaxMethod() Then
            Exit Sub
        End If

        MyBase.Render(writer)
    End Sub

    Protected ReadOnly Property IsPrimaryLanguage As Boolean
        Get
            Return Not IsAlternateLanguage
        End Get
    End Property

    ''' <summary>
    ''' True when the query string has visLang=2 or the language service reports the alternate
    ''' language; any other visLang value falls back to the service alone.
    ''' </summary>
    Protected ReadOnly Property IsAlternateLanguage As Boolean
        Get
            Return Request.QueryString.Get("visLang") = "2" OrElse _userLanguageService.IsAltLang()
        End Get
    End Property
    ''' <summary>
    ''' Read through Request's combined lookup, so the value can come from the query string, the
    ''' posted form or cookies.
    ''' </summary>
    Protected ReadOnly Property RequestSessionId() As String
        Get
            Return Request("txtSessionId")
        End Get
    End Property
    Protected ReadOnly Property RequestCinemaId() As String
        Get
            Return Request("cinemacode")
        End Get
    End Property

    ''' <summary>
    ''' Path relative to the application root, placed after ~/ when AJAX URLs are built.
    ''' </summary>
    Protected MustOverride Function GetPagePath() As String

    ''' <summary>
    ''' This method check if a new seats allocation session is initiated or not
    ''' </summary>
    Protected Function IsNewSession(order As Order) As Boolean
        ' Both request values must be present; otherwise no new session is being started. Example:
        ' an order for cinema 001 with CurrentSessionId 55 and a loaded CurrentSession, against
        ' request cinemacode=001 and txtSessionId=55, gives False; txtSessionId=56, or a
        ' CurrentSession of Nothing, gives True.
        Dim newSession = Not String.IsNullOrEmpty(RequestSessionId) AndAlso Not String.IsNullOrEmpty(RequestCinemaId)
        If Not newSession Then
            Return False
        End If

        If order Is Nothing Then
            Return True
        End If

        ' An order with no CurrentSessionId still matches on the cinema alone, provided that
        ' CurrentSession is loaded.
        If order.CinemaId = RequestCinemaId AndAlso
           (Not order.CurrentSessionId.HasValue OrElse Convert.ToString(order.CurrentSessionId.Value) = RequestSessionId) AndAlso
           order.CurrentSession IsNot Nothing Then
            'Both session and def have been fetched before check whether the session has been changed
            'Cinema ID and Session ID are the same
            Return False
        End If

        'Session info is not populated in the first place
        'or cinema or session has been changed
        Return True
    End Function

    ''' <summary>
    ''' Fetches the web client's copy of the order for this user session; an empty or whitespace
    ''' session id, or any message other than OK, throws instead of returning Nothing.
    ''' </summary>
    Protected Function LoadWebClientOrder() As WebClient.Order
        Dim message As String
        Dim userSessionId As String = UserSessionService.GetUserSessionId()

        If String.IsNullOrWhiteSpace(userSessionId) Then
            Throw New Exception("Customer ID cannot be resolved, therefore could not make an order for this customer as could not uniquely identify them.")
        End If

        Dim order As WebClient.Order = visUtilities.GetOrder(userSessionId, message)
        If order Is Nothing OrElse Not message = "OK" Then
            Throw New Exception("Error getting local order.")
        End If
        Return order
    End Function

    ''' <summary>
    ''' Returns Nothing when the user session has no in-progress order. Otherwise it fills in
    ''' tickets, concessions and the loyalty member, plus deliveries for online shop orders only, so
    ''' callers receive a fully loaded order.
    ''' </summary>
    Protected Function LoadInProgressOrder() As Order
        Dim userSessionId As String = UserSessionService.GetUserSessionId()

        Dim order As Order = _orderRepository.GetInProgressOrder(userSessionId)

        If order IsNot Nothing Then
            _orderTicketRepository.LoadTicketsForOrder(order)
            _orderConcessionRepository.LoadConcessionsForOrder(order)
            Dim loyaltyContext As ILoyaltyMemberContext = FormsAuthentication.GetLoyaltyMemberContext(userSessionId)
            LoyaltyMemberRepository.LoadLoyaltyMemberForOrder(order, loyaltyContext)
            If order.IsOnlineShopOrder Then
                _orderDeliveryRepository.LoadDeliveriesForOrder(order)
            End If
        End If

        Return order
    End Function

    ''' <summary>
    ''' A loyalty member already attached to the order wins; otherwise the member is looked up from
    ''' the forms authentication context of the current user session, which works even when order is
    ''' Nothing.
    ''' </summary>
    Protected Function GetLoggedInLoyaltyMember(order As Order) As Vista.Loyalty.Interpreter.LoyaltyMember
        If order IsNot Nothing AndAlso order.HasLoggedInAsLoyaltyMember Then
            Return order.LoyaltyMember
        End If

        Dim userSessionId As String = UserSessionService.GetUserSessionId()
        Dim loyaltyContext As ILoyaltyMemberContext = FormsAuthentication.GetLoyaltyMemberContext(userSessionId)
        Return LoyaltyMemberRepository.GetLoyaltyMemberFromUserSessionId(loyaltyContext)
    End Function

    ''' <summary>
    ''' NoRowFoundException from the repository is turned into a redirect to the session-not-exist
    ''' error page.
    ''' </summary>
    Protected Function LoadSession(cinemaId As String, sessionId As String) As Session
        Try
            Return _sessionRepository.GetSessionForCinema(sessionId, cinemaId)
        Catch ex As NoRowFoundException
            RedirectToErrorPage(InternalUrls.ErrorMessage.SessionNotExist)
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' ByRef because an expired session makes the method reload the in-progress order, and the
    ''' caller's variable must point at the reloaded object. Nothing happens unless IsNewSession
    ''' reports a different session.
    ''' </summary>
    Protected Sub ResetOrderForNewPurchase(webClientOrder As WebClient.Order, ByRef order As Order)

        If Not IsNewSession(order) Then
            Exit Sub
        End If

        Dim removalStatus As ExpiredSessionRemovalStatus = _orderDomainService.ResetOrderForNewSession(webClientOrder, order)

        Select Case removalStatus

            Case ExpiredSessionRemovalStatus.SessionExpired
                order = LoadInProgressOrder()
            ' An expired order cannot be updated, so the user is sent to the cart page with that
            ' message; any other status leaves order as it is.
            Case ExpiredSessionRemovalStatus.OrderExpired
                RedirectToCartPage(OrderCartMessageModes.OrderUnableToUpdate)

            Case Else
                Exit Sub
        End Select

    End Sub

    Protected Sub EnsureSiteIsOpenForSales(cinema As Vista.Connect.Cinema)

        ' Open falls through with no action; a closed backend system and a closed website each
        ' redirect to their own error page.
        Select Case _salesAvailabilityService.GetSalesAvailablityStatus(cinema)
            Case SalesAvailabilityStatus.Open
            Case SalesAvailabilityStatus.ClosedBackendSystem
                RedirectToErrorPage(InternalUrls.ErrorMessage.ClosedCinema)
            Case SalesAvailabilityStatus.ClosedWebSite
                RedirectToErrorPage(InternalUrls.ErrorMessage.ClosedSite)

        End Select
    End Sub

    ''' <summary>
    ''' With no order there is nothing to validate. A validation result that maps to a cart URL
    ''' redirects there, while a Nothing URL lets the edit continue.
    ''' </summary>
    Protected Sub EnsureOrderIsOkToEdit(order As Vista.Connect.Order, session As Session, orderVersionTracker As Vista.Connect.IClientOrderVersionTracker)
        If order Is Nothing Then
            Exit Sub
        End If

        Dim validationResult = _orderValidationService.ValidateForAddSessionToOrder(order, session, orderVersionTracker)
        Dim redirectUrl As String = norraNix.OrderCartUrlHelper.GetOrderCartUrlFromOrderValidationResult(validationResult, Me.IsPrimaryLanguage)
        If Not redirectUrl Is Nothing Then
            ' Response.Redirect with a single argument ends the response, so the calling page
            ' stops here.
            Response.Redirect(redirectUrl)
        End If
    End Sub

    Private Sub RedirectToCartPage(message As OrderCartMessageModes)
        Response.Redirect(TicketingUrls.GetOrderCartUrl(message, IsPrimaryLanguage))
    End Sub

    Friend Sub RedirectToErrorPage(message As InternalUrls.ErrorMessage)
        Response.Redirect(InternalUrls.GetErrorPageUrl(Me.IsPrimaryLanguage, message))
    End Sub

    ''' <summary>
    ''' Only authenticated users are affected. The repository extends the loyalty session by the
    ''' configured timeout and returns either the new expiry or Nothing, and only a returned value
    ''' resets the forms ticket, which keeps both expiries in step.
    ''' </summary>
    Private Sub UpdateLoyaltySessionExpiry()
        If FormsAuthentication.CurrentUser IsNot Nothing AndAlso FormsAuthentication.CurrentUser.Identity.IsAuthenticated Then
            'set expiry on each request
            Dim timeOutinSeconds = InternetTicketingConfigurationService.LoyaltyTimeoutInSeconds
            Dim newExpiration = LoyaltyMemberRepository.UpdateLoyaltySessionExpiry(UserSessionService.GetUserSessionId(), timeOutinSeconds)

            If newExpiration IsNot Nothing Then
                'update authentication ticket expiry
                FormsAuthentication.ResetAuthenticationTicketExpiry(newExpiration.Value)
            End If
        End If
    End Sub

End Class
