' Stand-in for the maker's Vista.Connect.Services library (not available here): only the types and members this site uses.
Imports System.Globalization
Imports Vista.Connect.Repositories

Namespace Connect.Services

    Public Interface IAttributeService
    End Interface

    Public Interface IAuthenticationService
    End Interface

    Public Interface IBusinessDayService
    End Interface

    Public Interface ICardWalletService
    End Interface

    Public Interface ICinemaEventService
    End Interface

    Public Interface ICinemaService
    End Interface

    Public Interface ICinemaTimeQueryService
    End Interface

    Public Interface IClientApplicationConfigurationService
        ReadOnly Property EnableManualSeatSelection As Boolean
        ReadOnly Property EnableSeatFirstOrdering As Boolean
    End Interface

    Public Interface IClientApplicationIdentifiers
    End Interface

    Public Interface IConceptAttributeService
    End Interface

    Public Interface IConcessionItemService
    End Interface

    Public Interface IConcessionPrintingService
    End Interface

    Public Interface IConcessionPromotionService
    End Interface

    Public Interface IConfigurationService
        ReadOnly Property PrimaryDataLanguage As String
        ReadOnly Property AlternateDataLanguage As String
        ReadOnly Property SmtpServer As String
        ReadOnly Property HasLoyaltyIntegration As Boolean
        ReadOnly Property DisplayGiftStores As Boolean
    End Interface

    Public Interface IConfirmOrderFieldConfigurationService
    End Interface

    Public Interface IDuplicatePaymentService
    End Interface

    Public Interface IDynamicTicketAvailabilityService
    End Interface

    Public Interface IFilmPersonService
    End Interface

    Public Interface IFormattingService
        Function FormatCurrency(valueInCents As Long, includeCurrencySymbol As Boolean, culture As CultureInfo, alwaysShowDecimals As Boolean) As String
        Function FormatLtyPoints(points As Decimal, decimalPlaces As Integer?) As String
        Function FormatTime(value As DateTime) As String
    End Interface

    Public Interface IGiftStoreService
    End Interface

    Public Interface ILoyaltyAccountService
    End Interface

    Public Interface ILoyaltyClubDataService
    End Interface

    Public Interface ILoyaltyEmailService
    End Interface

    Public Interface ILoyaltyMemberActivationService
    End Interface

    Public Interface ILoyaltyMemberClubService
    End Interface

    Public Interface ILoyaltyMemberRecognitionService
    End Interface

    Public Interface ILoyaltyMemberService
    End Interface

    Public Interface ILoyaltyPreferenceService
    End Interface

    Public Interface ILoyaltyRewardService
    End Interface

    Public Interface IMaxPaymentAttemptsService
    End Interface

    Public Interface IMembershipProgramService
    End Interface

    Public Interface IMobileDeviceService
    End Interface

    Public Interface IMovieService
    End Interface

    Public Interface INavigationMenuService
    End Interface

    Public Interface IOnlineVoucherValidationService
    End Interface

    Public Interface IOrderCancellationService
    End Interface

    Public Interface IOrderConcessionService
    End Interface

    Public Interface IOrderConfirmService
    End Interface

    Public Interface IOrderDeliveryAddressConfigurationService
    End Interface

    Public Interface IOrderLoyaltyService
    End Interface

    Public Interface IOrderPaymentService
    End Interface

    Public Interface IOrderService
    End Interface

    Public Interface IOrderSessionService
    End Interface

    Public Interface IOrderTicketService
    End Interface

    Public Interface IOrderTicketsValidationService
    End Interface

    Public Interface IOrderTimeoutService
    End Interface

    Public Interface IOrderValidationService
    End Interface

    Public Interface IPaymentFieldConfigurationService
    End Interface

    Public Interface IRestLoyaltyService
    End Interface

    Public Interface ISalesAvailabilityService
    End Interface

    Public Interface ISalesProfileService
    End Interface

    Public Interface IScheduledFilmSessionService
    End Interface

    Public Interface ISessionAreaCategoryService
    End Interface

    Public Interface ISessionExpiryService
    End Interface

    Public Interface ISessionService
    End Interface

    Public Interface ISessionTicketTypeValidationService
    End Interface

    Public Interface ISimilarSessionTicketPriceGroupingService
    End Interface

    Public Interface ISiteGroupService
    End Interface

    Public Interface ITicketDataService
    End Interface

    Public Interface ITicketingProcessConcessionItemService
        Function CinemaHasConcessionItemsForSaleForTicketingProcess(cinema As Cinema) As Boolean
    End Interface

    Public Interface IUserLanguageService
        Function IsAltLang() As Boolean
    End Interface

    Public Interface IUserSessionService
        Function GetUserSessionId() As String
        Sub SetUserSessionId(userSessionId As String)
    End Interface

    Public Interface IVoucherService
    End Interface

    Public Class AttributeService
        Implements IAttributeService
    End Class

    Public Class BusinessDayService
        Implements IBusinessDayService
    End Class

    Public Class CinemaEventService
        Implements ICinemaEventService
    End Class

    Public Class CinemaService
        Implements ICinemaService
    End Class

    Public Class CinemaTimeQueryService
        Implements ICinemaTimeQueryService
    End Class

    Public Class ConceptAttributeService
        Implements IConceptAttributeService
    End Class

    Public Class ConcessionItemService
        Implements IConcessionItemService
    End Class

    Public Class ConcessionPrintingService
        Implements IConcessionPrintingService
    End Class

    Public Class ConcessionPromotionService
        Implements IConcessionPromotionService
    End Class

    ''' <summary>
    ''' The cinema's system settings, read from the order database.
    ''' </summary>
    Public Class ConfigurationService
        Implements IConfigurationService

        Private ReadOnly _configurationRepository As IConfigurationRepository

        Public Sub New(configurationRepository As IConfigurationRepository)
            _configurationRepository = configurationRepository
        End Sub

        Private Function Setting(name As String) As String
            Return If(_configurationRepository.GetSystemSetting(Of String)(name), "")
        End Function

        Public ReadOnly Property PrimaryDataLanguage As String Implements IConfigurationService.PrimaryDataLanguage
            Get
                Return Setting("PrimaryDataLanguage")
            End Get
        End Property

        Public ReadOnly Property AlternateDataLanguage As String Implements IConfigurationService.AlternateDataLanguage
            Get
                Return Setting("AlternateDataLanguage")
            End Get
        End Property

        Public ReadOnly Property SmtpServer As String Implements IConfigurationService.SmtpServer
            Get
                Return Setting("SmtpServer")
            End Get
        End Property

        Public ReadOnly Property HasLoyaltyIntegration As Boolean Implements IConfigurationService.HasLoyaltyIntegration
            Get
                Return Setting("HasLoyaltyIntegration") = "Y"
            End Get
        End Property

        Public ReadOnly Property DisplayGiftStores As Boolean Implements IConfigurationService.DisplayGiftStores
            Get
                Return Setting("DisplayGiftStores") = "Y"
            End Get
        End Property
    End Class

    Public Class ConfirmOrderFieldConfigurationService
        Implements IConfirmOrderFieldConfigurationService
    End Class

    Public Class DuplicatePaymentService
        Implements IDuplicatePaymentService
    End Class

    Public Class DynamicTicketAvailabilityService
        Implements IDynamicTicketAvailabilityService
    End Class

    Public Class FilmPersonService
        Implements IFilmPersonService
    End Class

    ''' <summary>
    ''' Formats amounts, points and times the way the cinema's settings ask for.
    ''' </summary>
    Public Class FormattingService
        Implements IFormattingService

        Private ReadOnly _configurationRepository As IConfigurationRepository

        Public Sub New(configurationRepository As IConfigurationRepository)
            _configurationRepository = configurationRepository
        End Sub

        ''' <summary>
        ''' Whole amounts drop their decimals unless alwaysShowDecimals is set.
        ''' </summary>
        Public Function FormatCurrency(valueInCents As Long, includeCurrencySymbol As Boolean, culture As CultureInfo, alwaysShowDecimals As Boolean) As String Implements IFormattingService.FormatCurrency
            Dim format = If(alwaysShowDecimals OrElse valueInCents Mod 100 <> 0, "N2", "N0")
            Dim amount = (valueInCents / 100D).ToString(format, If(culture, CultureInfo.InvariantCulture))
            Return If(includeCurrencySymbol, If(_configurationRepository.GetSystemSetting(Of String)("CurrencySymbol"), "") & amount, amount)
        End Function

        Public Function FormatLtyPoints(points As Decimal, decimalPlaces As Integer?) As String Implements IFormattingService.FormatLtyPoints
            Return points.ToString("N" & If(decimalPlaces, 0), CultureInfo.InvariantCulture)
        End Function

        Public Function FormatTime(value As DateTime) As String Implements IFormattingService.FormatTime
            Return value.ToString("HH:mm", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' "A-5, A-6" for the allocated seats; notAllocatedText when none is allocated.
        ''' </summary>
        Public Shared Function FormatSeatTextFromSeatInfo(seats As IEnumerable(Of Seat), rowSeatSeparator As String, notAllocatedText As String) As String
            Dim allocated = seats.Where(Function(s) Not String.IsNullOrEmpty(s.RowId)).Select(Function(s) s.RowId & rowSeatSeparator & s.SeatNumber).ToList()
            Return If(allocated.Count = 0, notAllocatedText, String.Join(", ", allocated))
        End Function
    End Class

    Public Class GiftStoreService
        Implements IGiftStoreService
    End Class

    Public Class MaxPaymentAttemptsService
        Implements IMaxPaymentAttemptsService
    End Class

    Public Class MobileDeviceService
        Implements IMobileDeviceService
    End Class

    Public Class MovieService
        Implements IMovieService
    End Class

    Public Class NavigationMenuService
        Implements INavigationMenuService
    End Class

    Public Class OnlineVoucherValidationService
        Implements IOnlineVoucherValidationService
    End Class

    Public Class OrderCancellationService
        Implements IOrderCancellationService
    End Class

    Public Class OrderConcessionService
        Implements IOrderConcessionService
    End Class

    Public Class OrderConfirmService
        Implements IOrderConfirmService
    End Class

    Public Class OrderDeliveryAddressConfigurationService
        Implements IOrderDeliveryAddressConfigurationService
    End Class

    Public Class OrderPaymentService
        Implements IOrderPaymentService
    End Class

    Public Class OrderSessionService
        Implements IOrderSessionService
    End Class

    Public Class OrderTicketService
        Implements IOrderTicketService
    End Class

    Public Class OrderTicketsValidationService
        Implements IOrderTicketsValidationService
    End Class

    Public Class OrderTimeoutService
        Implements IOrderTimeoutService
    End Class

    Public Class OrderValidationService
        Implements IOrderValidationService
    End Class

    Public Class PaymentFieldConfigurationService
        Implements IPaymentFieldConfigurationService
    End Class

    Public Class SalesAvailabilityService
        Implements ISalesAvailabilityService
    End Class

    Public Class SalesProfileService
        Implements ISalesProfileService
    End Class

    Public Class ScheduledFilmSessionService
        Implements IScheduledFilmSessionService
    End Class

    Public Class SessionAreaCategoryService
        Implements ISessionAreaCategoryService
    End Class

    Public Class SessionExpiryService
        Implements ISessionExpiryService
    End Class

    Public Class SessionService
        Implements ISessionService
    End Class

    Public Class SessionTicketTypeValidationService
        Implements ISessionTicketTypeValidationService
    End Class

    Public Class SimilarSessionTicketPriceGroupingService
        Implements ISimilarSessionTicketPriceGroupingService
    End Class

    Public Class SiteGroupService
        Implements ISiteGroupService
    End Class

    Public Class TicketDataService
        Implements ITicketDataService
    End Class

    Public Class TicketingProcessConcessionItemService
        Implements ITicketingProcessConcessionItemService

        Public Function CinemaHasConcessionItemsForSaleForTicketingProcess(cinema As Cinema) As Boolean Implements ITicketingProcessConcessionItemService.CinemaHasConcessionItemsForSaleForTicketingProcess
            Throw New NotImplementedException("Concessions: visSelectConcessions.aspx and the info pop-ups")
        End Function
    End Class

    Public Class VoucherService
        Implements IVoucherService
    End Class

    ''' <summary>
    ''' Why an order may not be changed.
    ''' </summary>
    Public Class OrderErrors
        Public Property PaymentStarted As Boolean
        Public Property CanOnlyOrderItemsForSingleCinema As Boolean
        Public Property OrderModifiedElsewhere As Boolean
    End Class

End Namespace
