' Serves the loyalty reward shop page. On each load it turns away three kinds of visitor and sends
' them to the home URL: those who are not signed in, those whose site has the shop switched off,
' and those with no loyalty member for their user session. For everyone else it passes the member
' and the injected services to LoyaltyRewardShopHelper and keeps the result in ViewModel.
Imports System.Web.UI
Imports Ninject
Imports Vista.Connect.Services
Imports Vista.Connect.Repositories
Imports InternetTicketing.Domain.Services
Imports InternetTicketing.Infrastructure.Security
Imports norraNix.ViewModels
Imports norraNix.Helpers
Imports Vista.Connect.WebClient

Public Class LoyaltyRewardShop
    Inherits Page

    ''' <summary>
    ''' Each service is resolved from the Ninject kernel in a field initializer, so every page
    ''' instance has them before Page_Load runs.
    ''' </summary>
    Private ReadOnly _loyaltyPointsService As LoyaltyPointsService = Vista.Web.DependencyModule.Kernel.Get(Of LoyaltyPointsService)()
    Private ReadOnly _userlanguageService As IUserLanguageService = Vista.Web.DependencyModule.Kernel.Get(Of IUserLanguageService)()
    Private ReadOnly _loyaltyRewardShopService As Vista.Connect.Services.ILoyaltyRewardService = Vista.Web.DependencyModule.Kernel.Get(Of ILoyaltyRewardService)()
    Private ReadOnly _formsAuthentication As IFormsAuthentication = Vista.Web.DependencyModule.Kernel.Get(Of IFormsAuthentication)()
    Private ReadOnly _loyaltyPreferenceService As ILoyaltyPreferenceService = Vista.Web.DependencyModule.Kernel.Get(Of ILoyaltyPreferenceService)()
    Private ReadOnly _internetTicketingConfigurationService As IInternetTicketingConfigurationService = Vista.Web.DependencyModule.Kernel.Get(Of IInternetTicketingConfigurationService)()
    Private ReadOnly _clientApplicationConfigurationService As IClientApplicationConfigurationService = Vista.Web.DependencyModule.Kernel.Get(Of IClientApplicationConfigurationService)()
    Private ReadOnly _userSessionService As IUserSessionService = Vista.Web.DependencyModule.Kernel.Get(Of IUserSessionService)()
    Private ReadOnly _formattingService As IFormattingService = Vista.Web.DependencyModule.Kernel.Get(Of IFormattingService)()
    Private ReadOnly _restLoyaltyService As IRestLoyaltyService = Vista.Web.DependencyModule.Kernel.Get(Of IRestLoyaltyService)()


    ''' <summary>
    ''' Set by Page_Load from LoyaltyRewardShopHelper.BuildViewModel, and never set when one of the
    ''' guards redirects first.
    ''' </summary>
    Public Property ViewModel As LoyaltyRewardShopViewModel

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init

    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Each guard calls Response.Redirect with a single argument, which ends the response, so a
        ' rejected visitor never reaches the member lookup or the helper.
        If Not _formsAuthentication.IsAuthenticated Then
            Response.Redirect(InternetTicketing.Infrastructure.Routing.BrowsingUrls.GetHomeUrl(True))
        End If

        If Not _internetTicketingConfigurationService.EnableLoyaltyRewardShop Then
            Response.Redirect(InternetTicketing.Infrastructure.Routing.BrowsingUrls.GetHomeUrl(True))
        End If

        Dim userSessionID As String = _userSessionService.GetUserSessionId
        ' The member is looked up through the REST loyalty service by the current user session ID;
        ' Nothing here means the session has no loyalty member.
        Dim loyaltyMember = _restLoyaltyService.GetMember(userSessionID).LoyaltyMember
        If loyaltyMember Is Nothing Then
            Response.Redirect(InternetTicketing.Infrastructure.Routing.BrowsingUrls.GetHomeUrl(True))
        End If

        ' The helper receives the member found above together with the services it needs, and
        ' BuildViewModel produces the whole view model in one call.
        Dim helper As New LoyaltyRewardShopHelper(_loyaltyRewardShopService, _loyaltyPreferenceService, _clientApplicationConfigurationService, _loyaltyPointsService,
                                                  _userlanguageService, loyaltyMember, _internetTicketingConfigurationService, _formattingService)
        ViewModel = helper.BuildViewModel

    End Sub

End Class
