' Shows the signed-in loyalty member's club and username and handles signing out. Services are
' resolved from the Ninject kernel in the constructor, and the pre-render step fills the labels
' from the cached loyalty member and hides the control when no one is authenticated. Signing out
' first checks the in-progress order for tickets or concessions. If any exist, the user is sent to
' the loyalty sign-out page; otherwise the session is signed out here and the browser is
' redirected either to a configured third-party sign-out address or back to the current page.
Imports InternetTicketing.Domain.Services
Imports InternetTicketing.Domain.Services.Requests.Authentication
Imports Vista.Connect.Loyalty.Services
Imports Vista.Connect.Services
Imports Vista.Web
Imports Vista.Web.Language
Imports InternetTicketing.Infrastructure.Security
Imports System.Web
Imports Vista.Connect
Imports Vista.Connect.Repositories
Imports Ninject

Public Class SignedInWidget
    Inherits System.Web.UI.UserControl

#Region "Dependency Injection"

    Private ReadOnly _userSessionService As IUserSessionService
    Private ReadOnly _authenticationService As IAuthenticationService
    Private ReadOnly _loyaltyClubDataService As ILoyaltyClubDataService
    Private ReadOnly _formsAuthentication As IFormsAuthentication
    Private ReadOnly _currentLoyaltyMemberCacheService As InternetTicketing.Domain.Services.ILoyaltyMemberCacheService
    Private ReadOnly _configurationService As Vista.Connect.Services.IConfigurationService
    Private ReadOnly _userLangService As IUserLanguageService

    Private ReadOnly _orderRepository As IOrderRepository
    Private ReadOnly _orderTicketRepository As IOrderTicketRepository
    Private ReadOnly _orderConcessionRepository As IOrderConcessionRepository
    Private ReadOnly _internetTicketingConfigurationService As IInternetTicketingConfigurationService

    ''' <summary>
    ''' ASP.NET creates user controls through a parameterless constructor, so each dependency is
    ''' pulled from the shared kernel here rather than passed in.
    ''' </summary>
    Protected Sub New()
        _authenticationService = Vista.Web.DependencyModule.Kernel.Get(Of IAuthenticationService)()
        _formsAuthentication = Vista.Web.DependencyModule.Kernel.Get(Of IFormsAuthentication)()
        _loyaltyClubDataService = Vista.Web.DependencyModule.Kernel.Get(Of ILoyaltyClubDataService)()
        _currentLoyaltyMemberCacheService = Vista.Web.DependencyModule.Kernel.Get(Of InternetTicketing.Domain.Services.ILoyaltyMemberCacheService)()
        _configurationService = Vista.Web.DependencyModule.Kernel.Get(Of Vista.Connect.Services.IConfigurationService)()
        _userLangService = Vista.Web.DependencyModule.Kernel.Get(Of IUserLanguageService)()
        _userSessionService = Vista.Web.DependencyModule.Kernel.Get(Of IUserSessionService)()

        _orderRepository = Vista.Web.DependencyModule.Kernel.Get(Of IOrderRepository)()
        _orderConcessionRepository = Vista.Web.DependencyModule.Kernel.Get(Of IOrderConcessionRepository)()
        _orderTicketRepository = Vista.Web.DependencyModule.Kernel.Get(Of IOrderTicketRepository)()
        _internetTicketingConfigurationService = Vista.Web.DependencyModule.Kernel.Get(Of IInternetTicketingConfigurationService)()
    End Sub

#End Region

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        switchUserButton.Text = InternetTicketing.Infrastructure.Localisation.LoyaltySignIn.Logout
    End Sub

    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        widgetTitleLabel.Text = String.Format("{0} {1}", InternetTicketing.Infrastructure.Localisation.LoyaltySignIn.TitleText1, InternetTicketing.Infrastructure.Localisation.LoyaltySignIn.TitleText2)
        If _formsAuthentication.CurrentUser.IsAuthenticated Then
            Dim currentLoyaltyMember = _currentLoyaltyMemberCacheService.GetCurrentLoyaltyMember()
            ' Club IDs are strings, so the member's CurrentClubId is converted with ToString for
            ' the comparison. The club name is then taken from Name or NameAlt, depending on
            ' whether the user's language is the alternate one.
            Dim club = _loyaltyClubDataService.GetAllClubs().FirstOrDefault(Function(c) c.ID = currentLoyaltyMember.CurrentClubId.ToString())
            Dim clubNameToDisplay As String = club.GetPropertyInCorrectLang(_userLangService.IsAltLang(), Function(mc) mc.Name, Function(mc) mc.NameAlt)
            widgetBlurbLabel.Text = String.Format(InternetTicketing.Infrastructure.Localisation.LoyaltySignIn.SignedInMessage, "<em>" & clubNameToDisplay & "</em>")
            ' Both branches show the same Username value; only the label switches between email
            ' and username wording.
            If _configurationService.LoyaltySignInUsingEmail Then
                usernameLabel.InnerHtml = InternetTicketing.Infrastructure.Localisation.LoyaltySignIn.Email
                usernameTextBox.Text = currentLoyaltyMember.Username
            Else
                usernameLabel.InnerHtml = InternetTicketing.Infrastructure.Localisation.LoyaltySignIn.Username
                usernameTextBox.Text = currentLoyaltyMember.Username
            End If
        End If
        ' Hides the whole control when the user is not authenticated, regardless of what the block
        ' above filled in.
        Me.Visible = _formsAuthentication.IsAuthenticated()
    End Sub

    Protected Sub lnkBtnSignOut_Click(sender As Object, e As EventArgs) Handles switchUserButton.Click
        Dim isOrderLineItems = DoesOrderHaveLineItems()
        ' When tickets or concessions are in progress, sign-out is handed to the loyalty sign-out
        ' page and nothing is signed out here. Return stops the handler after the redirect call.
        If isOrderLineItems Then
            Response.Redirect(InternetTicketing.Infrastructure.Routing.BrowsingUrls.GetLoyaltySignOutPageUrl(Nothing))
            Return
        End If

        _authenticationService.SignOut(New SignOutRequest() With {
                                       .CancelAssociatedOrder = isOrderLineItems
                                      })
        Response.Redirect(GetAfterSignOutRedirectUrl())
    End Sub

    Private Function GetAfterSignOutRedirectUrl() As String

        Dim redirectToUrl As String
        ' When a third-party sign-out address is configured, its existing query parameters are
        ' kept and returnUrl is set, or replaced if already present, to the absolute address of
        ' the current request. For example, a query of x=1 becomes x=1&returnUrl= followed by the
        ' encoded current address.
        Dim thirdPartySignOutUri = _internetTicketingConfigurationService.ThirdPartySignOutUri

        If Not String.IsNullOrEmpty(thirdPartySignOutUri) Then
            Dim uriBuilder = New System.UriBuilder(thirdPartySignOutUri)
            Dim queryStringValueCollection = System.Web.HttpUtility.ParseQueryString(uriBuilder.Query)
            queryStringValueCollection.Item("returnUrl") = New System.Uri(Request.Url, Request.RawUrl).ToString()
            uriBuilder.Query = queryStringValueCollection.ToString
            redirectToUrl = uriBuilder.ToString
        Else
            ' Without that setting, the user returns to the current page by its raw path and
            ' query.
            redirectToUrl = Request.RawUrl
        End If
        Return redirectToUrl
    End Function


    ''' <summary>
    ''' Finds the in-progress order for the current user session and reports whether it holds any
    ''' tickets or concessions. Tickets are loaded first, and concessions are loaded only when no
    ''' tickets are found. Returns False when there is no in-progress order.
    ''' </summary>
    Private Function DoesOrderHaveLineItems() As Boolean
        Dim sessionId As String
        sessionId = _userSessionService.GetUserSessionId()

        Dim order As Order = _orderRepository.GetInProgressOrder(sessionId)
        If order IsNot Nothing Then
            _orderTicketRepository.LoadTicketsForOrder(order)
            If order.AllTickets.Any Then
                Return True
            End If

            _orderConcessionRepository.LoadConcessionsForOrder(order)
            If order.AllConcessions.Any Then
                Return True
            End If

        End If

        Return False

    End Function
End Class
