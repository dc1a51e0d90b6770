Imports Ninject
Imports Vista.Connect
Imports Vista.Connect.Services
Imports Vista.Connect.Repositories
Imports Vista.Web
Imports InternetTicketing.Infrastructure.Routing
Imports InternetTicketing.Infrastructure.Routing.Configuration

''' <summary>
''' Ends the customer's booking session and always finishes by redirecting, either home or to a
''' custom cancel page.
''' </summary>
Public Class CancelUserSession
    Inherits System.Web.UI.Page

    Private _browsingPagesConfiguration As IBrowsingPagesPathConfiguration
    Private _userSessionService As IUserSessionService
    Private _loyaltyMemberSessionRepository As ILoyaltyMemberSessionRepository
    Private _userLanguageService As IUserLanguageService
    Private _duplicatePaymentService As IDuplicatePaymentService

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Services come from the Ninject kernel on every load, not through constructor
        ' injection.
        _browsingPagesConfiguration = DependencyModule.Kernel.Get(Of IBrowsingPagesPathConfiguration)()
        _userSessionService = DependencyModule.Kernel.Get(Of IUserSessionService)()
        _loyaltyMemberSessionRepository = DependencyModule.Kernel.Get(Of ILoyaltyMemberSessionRepository)()
        _userLanguageService = DependencyModule.Kernel.Get(Of IUserLanguageService)()
        _duplicatePaymentService = DependencyModule.Kernel.Get(Of IDuplicatePaymentService)()

        ' The home URL follows the user's language choice.
        Dim isNativeLang = _userLanguageService.IsPrimaryLang()
        Dim homeUrl = BrowsingUrls.GetHomeUrl(isNativeLang)

        'Get the old session ID
        Dim oldSessionId = _userSessionService.GetUserSessionId()

        'If there is no session ID, just go to the home page
        If String.IsNullOrWhiteSpace(oldSessionId) Then
            ' Redirect ends the response here, so the steps below only run when a session ID
            ' exists.
            Response.Redirect(homeUrl)
        End If

        'We have a session but should go to a custom cancel page
        If _browsingPagesConfiguration.IsCustomCancelOrderPageConfigured Then
            'Redirect to the custom page
            Response.Redirect(BrowsingUrls.GetCancelOrderUrl(oldSessionId))
        End If

        'We have a session and no custom page is configured
        If _duplicatePaymentService.EnableDuplicatePaymentPrevention() Then
            'We should try to figure out the new session ID
            _userSessionService.ResetUserSession()
            ' Read only after ResetUserSession, so this is the new ID rather than the old one.
            Dim newSessionId = _userSessionService.GetUserSessionId()

            'We have a new session, now do a bit of cleanup - reset the
            'CreatedBy user session IDs of tracking objects.
            _loyaltyMemberSessionRepository.ResetAssociatedUserSessionId(oldSessionId, newSessionId)
        End If

        ' Reached when there is a session and no custom cancel page, whether or not the
        ' session was reset.
        Response.Redirect(homeUrl)
    End Sub

End Class
