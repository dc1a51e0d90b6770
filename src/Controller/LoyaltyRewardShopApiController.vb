' Serves an AJAX endpoint that redeems one loyalty reward for the signed-in member and returns the
' outcome as JSON. PurchaseReward resolves the member twice, once from the cache and once from the
' loyalty REST service. It then looks up the reward and asks the reward service to purchase it,
' passing confirmation email data. On success it refreshes the session user and returns the
' updated reward, point balances and a formatted timestamp. Otherwise it maps the failure flags to
' a localised message, and failures inside the method, exceptions included, come back as JSON
' messages rather than HTTP errors.
Imports System.Web
Imports System.Web.Mvc
Imports Ninject
Imports InternetTicketing.Domain.Caching
Imports InternetTicketing.Domain.Services
Imports InternetTicketing.Infrastructure
Imports Vista.Connect.Loyalty
Imports Vista.Connect.Services
Imports Vista.Connect.Services.Requests.LoyaltyRewards
Imports Vista.Connect.Services.Responses.LoyaltyRewards
Imports Vista.Loyalty.Interpreter
Imports Vista.Web
Imports Vista.Web.CustomAttributes
Imports Vista.Web.Routing
Imports norraNix.AjaxRequests
Imports norraNix.AjaxResponses
Imports norraNix.Helpers

Namespace Controller
Public Class LoyaltyRewardShopApiController
    Inherits System.Web.Mvc.Controller

    Private ReadOnly _loyaltyMemberCacheService As ILoyaltyMemberCacheService
    Private ReadOnly _userSessionService As IUserSessionService

    Private ReadOnly _loyaltyRewardService As ILoyaltyRewardService
    Private ReadOnly _clientApplicationConfigurationService As IClientApplicationConfigurationService
    Private ReadOnly _internetTicketingConfigurationService As IInternetTicketingConfigurationService
    Private ReadOnly _loyaltyPointsSerice As LoyaltyPointsService

    Private ReadOnly _authenticationService As IAuthenticationService
    Private ReadOnly _formattingService As IFormattingService
    Private ReadOnly _loyaltyPreferenceService As ILoyaltyPreferenceService
    Private ReadOnly _userLanguageService As IUserLanguageService
    Private ReadOnly _restLoyaltyService As IRestLoyaltyService


    ''' <summary>
    ''' Every dependency is resolved from the shared Ninject kernel at construction, so each
    ''' controller instance gets whatever the kernel's bindings supply.
    ''' </summary>
    Public Sub New()
        _loyaltyPointsSerice = DependencyModule.Kernel.Get(Of LoyaltyPointsService)()

        _userSessionService = DependencyModule.Kernel.Get(Of IUserSessionService)()
        _loyaltyRewardService = DependencyModule.Kernel.Get(Of ILoyaltyRewardService)()
        _clientApplicationConfigurationService = DependencyModule.Kernel.Get(Of IClientApplicationConfigurationService)()
        _internetTicketingConfigurationService = DependencyModule.Kernel.Get(Of IInternetTicketingConfigurationService)()
        _loyaltyMemberCacheService = DependencyModule.Kernel.Get(Of ILoyaltyMemberCacheService)()
        _loyaltyPreferenceService = DependencyModule.Kernel.Get(Of ILoyaltyPreferenceService)()

        _authenticationService = DependencyModule.Kernel.Get(Of IAuthenticationService)()
        _formattingService = DependencyModule.Kernel.Get(Of IFormattingService)()
        _userLanguageService = DependencyModule.Kernel.Get(Of IUserLanguageService)()
        _restLoyaltyService = DependencyModule.Kernel.Get(Of IRestLoyaltyService)()
    End Sub

    <HttpPost>
    Public Function PurchaseReward(ajaxRequest As PurchaseRewardAjaxRequest) As JsonResult
        ' Filled in step by step and returned at the end; the early exits return fresh responses
        ' instead of this one.
        Dim response = New PurchaseRewardAjaxResponse()

        Try
            'Get logged on user details
            Dim member As InternetTicketing.Domain.Caching.LoyaltyMember = _loyaltyMemberCacheService.GetCurrentLoyaltyMember
            ' No cached member means no signed-in user, so the generic error is returned and
            ' RedemptionSuccessful keeps its default value.
            If member Is Nothing Then Return Json(New PurchaseRewardAjaxResponse() With {
                .RedemptionMessage = Localisation.LoyaltyRewardShop.UnexpectedError
                                                  })


            ' Get Vista members
            Dim userSessionId = _userSessionService.GetUserSessionId()
            ' A second lookup by session id. Its MemberID drives the reward lookup, while the
            ' purchase below uses the cached member's CurrentMembershipId.
            Dim loyaltyMember As Vista.Loyalty.Interpreter.LoyaltyMember = _restLoyaltyService.GetMember(userSessionId).LoyaltyMember

            If loyaltyMember Is Nothing Then
                Return Json(New PurchaseRewardAjaxResponse() With {
                    .RedemptionMessage = Localisation.LoyaltyRewardShop.UnavilableError
                })
            End If

            ' The helper is bound to this member and is used below only to build the collection
            ' notes for the email.
            Dim loyaltyRewardShopHelper = New LoyaltyRewardShopHelper(_loyaltyRewardService, _loyaltyPreferenceService, _clientApplicationConfigurationService, _loyaltyPointsSerice, _userLanguageService, loyaltyMember, _internetTicketingConfigurationService, _formattingService)


            'get manual reward                  
            Dim reward = _loyaltyRewardService.GetManualReward(New GetManualRewardRequest() With {
                        .RecognitionId = ajaxRequest.RecognitionId,
                        .MembershipId = loyaltyMember.MemberID}).Reward

            ' An unknown reward ends the request before any purchase is attempted.
            If reward Is Nothing Then
                Return Json(New PurchaseRewardAjaxResponse() With {
                    .RedemptionMessage = Localisation.LoyaltyRewardShop.UnavilableError
                })
            End If


            'purchase manual rewards
            Dim emailData = New ManualRewardPurchaseConfirmationEmailData()
            ' The email content follows the user's language choice and the reward's collection
            ' period notes.
            emailData.IsAltLang = _userLanguageService.IsAltLang
            emailData.AdditionalCollectionInstructions = loyaltyRewardShopHelper.GetCollectionPeriodNotes(reward.Recognition)

            ' Quantity is fixed at 1, so each call redeems a single unit whatever the request
            ' holds.
            Dim rewardResponse As PurchaseManualRewardResponse = _loyaltyRewardService.PurchaseManualReward(New PurchaseManualRewardRequest() With {
                        .LoyaltyCinemaId = ajaxRequest.LoyaltyCinemaId,
                        .MembershipId = member.CurrentMembershipId,
                        .UserSessionId = userSessionId,
                        .Quantity = 1,
                         .RecognitionId = ajaxRequest.RecognitionId,
                         .EmailData = emailData
                                                                                })


            response.RedemptionSuccessful = rewardResponse.PurchaseSuccessful

            If rewardResponse.PurchaseSuccessful Then
                'Update the current user in session with new loyaltyMember 
                _authenticationService.RefreshLocalUser(rewardResponse.UpdatedMember, rewardResponse.UpdatedMember.ExpiryDate)

                ' UpdatedReward and UpdatedMember reflect the state after the purchase, so the
                ' client can redraw the reward and balances without another request.
                response.ManualRecognition = rewardResponse.UpdatedReward.Recognition
                response.PointBalances = _loyaltyPointsSerice.GetPointsBalances(rewardResponse.UpdatedMember)
                ' The timestamp is the server's local time when the response is built, not a value
                ' from the loyalty service.
                response.LoyaltyMemberUpdateDateFormatted = _formattingService.FormatDate(Date.Now)
                response.RedemptionMessage = Localisation.LoyaltyRewardShop.RedemptionSuccessfulMessage
            Else

                ' The flags are checked in this order, so the first one that is set decides the
                ' message. Both no-longer-available and not-found give the unavailable message,
                ' and any other failure falls to the generic one.
                If rewardResponse.InsufficientPoints Then
                    response.RedemptionMessage = Localisation.LoyaltyRewardShop.InsufficientPointsError
                ElseIf rewardResponse.RecognitionNoLongerAvailable Then
                    response.RedemptionMessage = Localisation.LoyaltyRewardShop.UnavilableError
                ElseIf rewardResponse.RecognitionNotFound Then
                    response.RedemptionMessage = Localisation.LoyaltyRewardShop.UnavilableError
                Else
                    response.RedemptionMessage = Localisation.LoyaltyRewardShop.UnexpectedError
                End If
            End If
        Catch ex As Exception
            ' Any exception, including one from the lookups above, is reported as an unsuccessful
            ' redemption with the generic message, and the exception itself is discarded.
            response.RedemptionSuccessful = False
            response.RedemptionMessage = Localisation.LoyaltyRewardShop.UnexpectedError
        End Try

        Return Json(response)
    End Function
    
End Class
End Namespace
