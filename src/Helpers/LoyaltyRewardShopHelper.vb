' Builds the reward shop view model for one loyalty member. It gathers the member's preferred
' cinemas minus those configured to be hidden, the default points balance and its balance type,
' and the member's manual rewards grouped first by recognition type and then by item class.
' Rewards pass a filter, and each one kept gets localised text plus optional expiry, quantity and
' pickup notes from the helper functions, which read configured thresholds. The constructor
' supplies every service and the member, and BuildViewModel is the entry point that calls the
' helpers.
Imports InternetTicketing.Infrastructure
Imports InternetTicketing.Domain.Services
Imports norraNix.ViewModels
Imports Vista.Connect.Services
Imports Vista.Connect.Services.Requests.LoyaltyRewards
Imports Vista.Connect.Services.Responses.LoyaltyRewards
Imports Vista.Loyalty.Interpreter
Imports Vista.Loyalty.Interpreter.DataTypes
Imports Vista.Web.Language

Namespace Helpers
    Public Class LoyaltyRewardShopHelper

        Private ReadOnly _loyaltyRewardService As ILoyaltyRewardService
        Private ReadOnly _loyaltyPreferenceService As ILoyaltyPreferenceService
        Private ReadOnly _internetTicketingConfigurationService As IInternetTicketingConfigurationService
        Private ReadOnly _clientApplicationConfigurationService As IClientApplicationConfigurationService
        Private ReadOnly _loyaltyPointsService As LoyaltyPointsService
        Private ReadOnly _userLanguageService As IUserLanguageService
        Private ReadOnly _formattingService As IFormattingService
        ''' <summary>
        ''' The member whose balance and rewards are read; it is fixed at construction, so one
        ''' helper instance only ever builds a model for this member.
        ''' </summary>
        Private ReadOnly _loyaltyMember As LoyaltyMember

        Public Sub New(loyaltyRewardService As ILoyaltyRewardService, _
                       loyaltyPreferenceService As ILoyaltyPreferenceService, _
                       clientApplicationConfigurationService As IClientApplicationConfigurationService, _
                       loyaltyPointsService As LoyaltyPointsService, _
                       userLanguageService As IUserLanguageService, _
                       loyaltyMember As LoyaltyMember, _
                       internetTicketingConfigurationService As IInternetTicketingConfigurationService, _
                       formattingService As IFormattingService)
            _loyaltyRewardService = loyaltyRewardService
            _loyaltyPreferenceService = loyaltyPreferenceService
            _clientApplicationConfigurationService = clientApplicationConfigurationService
            _loyaltyPointsService = loyaltyPointsService
            _userLanguageService = userLanguageService
            _loyaltyMember = loyaltyMember
            _internetTicketingConfigurationService = internetTicketingConfigurationService
            _formattingService = formattingService
        End Sub

        Public Function BuildViewModel() As LoyaltyRewardShopViewModel
            Dim model As New LoyaltyRewardShopViewModel
            ' Read once and passed to every GetPropertyInCorrectLang call below, along with both
            ' the plain and the Alt selector, so all names and descriptions in the model come from
            ' the same language variant.
            Dim isAltLang As Boolean = _userLanguageService.IsAltLang()
            '
            ' Cinemas
            '
            Dim hideLoyaltyCinemas As IEnumerable(Of String) = _clientApplicationConfigurationService.LoyaltyCinemasToHide
            ' The configured cinemas to hide are handed to the preference service so they are left
            ' out of the list, and ToList runs that query once before the loop.
            Dim loyaltyCinemas As List(Of Vista.Connect.Loyalty.LoyaltyCinema) = _loyaltyPreferenceService.GetPreferredSiteList(hideLoyaltyCinemas).ToList

            Dim cinemas As New List(Of LoyaltyRewardShopViewModel.CinemaViewModel)
            For Each cinema As Vista.Connect.Loyalty.LoyaltyCinema In loyaltyCinemas
                Dim cinemaVM As New LoyaltyRewardShopViewModel.CinemaViewModel
                cinemaVM.LoyaltyCinema = cinema
                cinemaVM.Name = cinema.GetPropertyInCorrectLang(isAltLang, Function(lc) lc.Name, Function(lc) lc.NameAlt)
                cinemas.Add(cinemaVM)
            Next
            model.Cinemas = cinemas

            ' The formatted and raw balances both come from the member's default balance, and
            ' TimeOfUpdateFormatted records the current time so the page can show when that
            ' balance was read.
            Dim defaultBalanceFormatted As String = _loyaltyPointsService.GetDefaultPointsBalanceFormatted(_loyaltyMember)
            model.TimeOfUpdateFormatted = _formattingService.FormatDate(Date.Now)
            model.CurrentBalanceFormatted = defaultBalanceFormatted
            model.CurrentBalance = _loyaltyPointsService.GetDefaultPointsBalance(_loyaltyMember)

            ' Stays 0 when the member has no default balance type, and the reward filter below
            ' then keeps only rewards whose BalanceTypeId is 0.
            Dim defaultBalanceId As Integer = 0
            Dim defaultBalanceType As BalanceType = _loyaltyPointsService.GetDefaultBalanceType(_loyaltyMember)
            If defaultBalanceType IsNot Nothing Then
                model.DefaultBalanceType = defaultBalanceType
                defaultBalanceId = Convert.ToInt32(defaultBalanceType.BalanceTypeID)
            End If

            Dim request As New GetManualRewardsForMemberRequest With {.MembershipId = _loyaltyMember.MemberID}
            Dim response As GetManualRewardsForMemberResponse = _loyaltyRewardService.GetManualRewardsForMember(request)

            Dim categories As New List(Of LoyaltyRewardShopViewModel.RecognitionTypeCategoryViewModel)

            For Each rt As RecognitionType In response.RecognitionTypes
                ' The Where lambda below reads this local, and ToList runs the filter at once
                ' within the same iteration.
                Dim recognitionType As RecognitionType = rt
                ' A reward is kept only if its recognition type name matches, it is marked for
                ' display, it has stock left and it is on the default balance, so a reward with
                ' TotalAvailable 0 or on another balance type never reaches any category or
                ' AllManualRecognitions.
                Dim manualRewardsForRecognitionType As IList(Of Vista.Connect.Loyalty.ManualReward) = _
                    response.Rewards _
                        .Where(Function(m) m.Recognition.RecognitionTypeName = recognitionType.Name _
                            AndAlso m.Recognition.DisplayRecognition _
                            AndAlso m.Recognition.TotalAvailable > 0 _
                            AndAlso m.Recognition.BalanceTypeId = defaultBalanceId) _
                        .ToList

                Dim recognitionTypeCategory As New LoyaltyRewardShopViewModel.RecognitionTypeCategoryViewModel
                recognitionTypeCategory.Name = rt.GetPropertyInCorrectLang(isAltLang,
                                                                           Function(q) q.Name,
                                                                           Function(q) q.NameAlt)
                recognitionTypeCategory.RecognitionType = rt

                ' Every item class in the response is tried for each recognition type, and the
                ' rewards already filtered for this type are narrowed further by ItemClassCode.
                For Each ic As ItemClass In response.ItemClasses
                    Dim itemClass As ItemClass = ic
                    Dim manualRewardsForItemClass As IList(Of Vista.Connect.Loyalty.ManualReward) = _
                        manualRewardsForRecognitionType.Where(Function(m) m.Recognition.Item.ItemClassCode = itemClass.Code).ToList

                    Dim itemClassCategory As New LoyaltyRewardShopViewModel.ItemClassCategoryViewModel
                    itemClassCategory.Name = ic.GetPropertyInCorrectLang(isAltLang,
                                                                         Function(q) q.Name,
                                                                         Function(q) q.NameAlt)
                    itemClassCategory.ItemClass = itemClass

                    For Each manualReward As Vista.Connect.Loyalty.ManualReward In manualRewardsForItemClass
                        Dim recognition As Recognition = manualReward.Recognition

                        Dim manualRewardItem As New LoyaltyRewardShopViewModel.ManualRecognitionItemViewModel
                        manualRewardItem.ManualRecognition = recognition

                        manualRewardItem.Name = manualReward.GetPropertyInCorrectLang(isAltLang,
                                                                                        Function(r) r.Name,
                                                                                        Function(r) r.NameAlt)
                        manualRewardItem.ExpiryDateFormatted = GetExpiryDateFormatted(recognition)
                        manualRewardItem.QuantityRemainingFormatted = GetQuantityRemainingFormatted(recognition)
                        manualRewardItem.Description = manualReward.GetPropertyInCorrectLang(isAltLang,
                                                                                             Function(r) r.Description,
                                                                                             Function(r) r.DescriptionAlt)
                        manualRewardItem.CollectionNotes = recognition.GetPropertyInCorrectLang(isAltLang,
                                                                                                Function(r) r.CollectionInstructions,
                                                                                                Function(r) r.CollectionInstructionsAlt)
                        manualRewardItem.CollectionPeriodNotes = GetCollectionPeriodNotes(recognition)

                        itemClassCategory.Items.Add(manualRewardItem)
                        ' Each reward goes both into its nested item-class category and into the
                        ' flat AllManualRecognitions list.
                        model.AllManualRecognitions.Add(manualRewardItem)
                    Next

                    ' Item classes with no matching rewards are dropped, so every nested category
                    ' holds at least one item.
                    If itemClassCategory.Items.Any() Then
                        recognitionTypeCategory.ItemClassCategories.Add(itemClassCategory)
                    End If
                Next

                ' A recognition type is kept only if at least one of its item classes survived,
                ' and the first surviving item class is flagged as first.
                If recognitionTypeCategory.ItemClassCategories.Any() Then
                    recognitionTypeCategory.ItemClassCategories(0).IsFirstCategory = True
                    categories.Add(recognitionTypeCategory)
                End If

                ' Runs on every pass, but it always flags categories(0), which is the first
                ' recognition type that was kept, so the flag ends up on that one element alone.
                If categories.Any() Then
                    categories(0).IsFirstCategory = True
                End If
            Next

            model.RecognitionTypeCategories = categories
            ' These lists come straight from the response without the filtering above, so they can
            ' include types, classes and groups that have no displayed rewards.
            model.AllRecognitionTypes = response.RecognitionTypes
            model.AllItemClasses = response.ItemClasses
            model.AllItemGroups = response.ItemGroups

            Return model
        End Function

        ''' <summary>
        ''' Returns Nothing unless the recognition is collected and has a positive DaysToCollect;
        ''' otherwise it returns a localised pickup message.
        ''' </summary>
        Public Function GetCollectionPeriodNotes(recognition As Recognition) As String
            If Not recognition.IsCollected Then
                Return Nothing
            End If

            If Not recognition.DaysToCollect.HasValue OrElse recognition.DaysToCollect.Value <= 0 Then
                Return Nothing
            End If

            Dim collectDate As String
            Dim message As String = Localisation.LoyaltyRewardShop.PickupDateMessage

            ' For example, DaysToCollect 3 gives today plus three days, and the plural message is
            ' formatted with {0}=3 and {1}=that date.
            collectDate = _formattingService.FormatDate(DateTime.Now.AddDays(recognition.DaysToCollect.Value))
            ' With exactly one day, the singular message is used instead.
            If recognition.DaysToCollect = 1 Then
                message = Localisation.LoyaltyRewardShop.PickupDateMessageSingular
            End If

            Return String.Format(message, recognition.DaysToCollect.Value, collectDate)
        End Function

        Private Function GetExpiryDateFormatted(recognition As Recognition) As String
            ' Return a date to display if the recognition is expiring soon. Only displays if the date is within
            ' the configured expiry visibility threshold (in days).
            ' If there is no available date or the threshold is less than a day then Nothing is returned.

            If recognition.LatestAvailableDate Is Nothing Then
                Return Nothing
            End If

            ' A threshold of zero or less turns off the expiry display completely.
            Dim threshold As Integer = _internetTicketingConfigurationService.LoyaltyRewardShopExpiryVisibilityThreshold

            If threshold <= 0 Then
                Return Nothing
            End If

            ' Fractional days until the latest available date; for example, with threshold 7, a
            ' date 5.5 days away gives 5.5 < 7 and is shown, a date 10 days away returns Nothing,
            ' and a past date gives a negative value that is also shown.
            Dim daysLeft As Double = recognition.LatestAvailableDate.Value.Subtract(DateTime.Now).TotalDays
            If daysLeft < threshold Then
                Return _formattingService.FormatDate(CDate(recognition.LatestAvailableDate))
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns Nothing for unlimited rewards or when stock is above the configured threshold;
        ''' for example, with threshold 5, TotalAvailable 3 gives "3" and 6 gives Nothing.
        ''' </summary>
        Private Function GetQuantityRemainingFormatted(recognition As Recognition) As String
            If recognition.IsUnlimitedReward() Then
                Return Nothing
            End If

            Dim threshold As Integer = _internetTicketingConfigurationService.LoyaltyRewardShopRemainingVisibilityThreshold
            If recognition.TotalAvailable > threshold Then
                Return Nothing
            End If

            Return recognition.TotalAvailable
        End Function

    End Class

End Namespace
