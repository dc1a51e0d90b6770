' Stand-in for the maker's Vista.Connect.Services library (not available here): only the types and members this site uses.
Imports Vista.Connect.Configuration
Imports Vista.Connect.Configuration.Ticketing
Imports Vista.Connect.Loyalty
Imports Vista.Web
Imports Vista.Loyalty.Interpreter
Imports System.Globalization
Imports Vista.Connect.Repositories

Namespace Connect.Services

    Public Interface IAttributeService
    End Interface

    Public Interface IBusinessDayService
    End Interface

    Public Interface ICardWalletService
        Function GetCardByToken(token As String) As WalletCard
        Sub RemoveCardFromWallet(card As WalletCard)
    End Interface

    Public Interface ICinemaEventService
    End Interface

    Public Interface ICinemaService
        Function CinemaAllowsAutomaticSeatAllocation(cinema As Cinema) As Boolean
        Function GetById(cinemaId As String) As Cinema
        Function IsCinemaPrintAtHomeAllowed(cinema As Cinema) As Boolean
        Function GetGiftStore() As Cinema
    End Interface

    Public Interface ICinemaTimeQueryService
    End Interface

    Public Interface IClientApplicationConfigurationService
        ReadOnly Property LoyaltyCinemasToHide As IEnumerable(Of String)
        ReadOnly Property OrderTimeLimitInSeconds As Integer
        ReadOnly Property EnableManualSeatSelection As Boolean
        ReadOnly Property EnableSeatFirstOrdering As Boolean
        ReadOnly Property ClientId As String
        ReadOnly Property WorkstationName As String
        ReadOnly Property ClientClass As String
    End Interface

    Public Interface IClientApplicationIdentifiers
        ReadOnly Property ClientClass As String
    End Interface

    Public Interface IConceptAttributeService
    End Interface

    Public Interface IConcessionItemService
    End Interface

    Public Interface IConcessionPrintingService
    End Interface

    Public Interface IConcessionPromotionService
        Sub ApplyPromotionsToOrderConcessions(order As Order)
        Sub ApplyPromotionsToConcessions(items As List(Of ConcessionItem), member As LoyaltyMember, cinemaId As String, sessionId As String)
    End Interface

    Public Interface IConfigurationService
        ReadOnly Property PrimaryDataLanguage As String
        ReadOnly Property AlternateDataLanguage As String
        ReadOnly Property SmtpServer As String
        ReadOnly Property HasLoyaltyIntegration As Boolean
        ReadOnly Property DisplayGiftStores As Boolean
        ReadOnly Property LoyaltySignInUsingEmail As Boolean
        ReadOnly Property TicketFeeDisplayMode As ETicketFeeDisplayMode
        ReadOnly Property VoucherTextFormat As VoucherTextFormat
        ReadOnly Property PrimaryLanguageCultureInfo As CultureInfo
        ReadOnly Property SendBookingConfirmationEmails As Boolean
        ReadOnly Property SendPrintAtHomeTicketWithEmail As Boolean
        ReadOnly Property IsDualLanguage As Boolean
        ReadOnly Property RowSeatSeparator As String
        ReadOnly Property LoyaltyViaSalesServer As Boolean
        Function LoyaltyLocalSettings(clientClass As String) As String
    End Interface

    Public Interface IConfirmOrderFieldConfigurationService
        Function GetConfirmOrderFieldsMetadata(loyaltyMember As LoyaltyMember) As Web.Metadata.FieldMetadata(Of ConfirmOrderFields)
    End Interface

    Public Interface IDuplicatePaymentService
        Function EnableDuplicatePaymentPrevention() As Boolean
    End Interface

    Public Interface IDynamicTicketAvailabilityService
        Sub RefreshTicketAvailabilityForSession(cinema As Cinema, session As Session)
    End Interface

    Public Interface IFilmPersonService
    End Interface

    Public Interface IFormattingService
        Function FormatCurrency(valueInCents As Long, includeCurrencySymbol As Boolean, culture As CultureInfo, alwaysShowDecimals As Boolean) As String
        Function FormatLtyPoints(points As Decimal, decimalPlaces As Integer?, Optional alwaysShowDecimals As Boolean = False) As String
        Function FormatTime(value As DateTime) As String
        Function FormatDate(value As DateTime) As String
    End Interface

    Public Interface IGiftStoreService
        Function GetConcessionsForGeneralSales() As IEnumerable(Of ConcessionItem)
    End Interface

    Public Interface ILoyaltyAccountService
    End Interface

    Public Interface ILoyaltyClubDataService
        Function GetAllClubs() As IEnumerable(Of Club)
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
        Function ValidateMember(login As String, password As String) As Vista.Loyalty.Interpreter.LoyaltyMember
        Function GetMember(memberId As String) As Vista.Loyalty.Interpreter.LoyaltyMember
    End Interface

    Public Interface ILoyaltyPreferenceService
        Function GetPreferredSiteList(cinemasToHide As IEnumerable(Of String)) As IEnumerable(Of Loyalty.LoyaltyCinema)
    End Interface

    Public Interface ILoyaltyRewardService
        Function GetManualRewardsForMember(request As Requests.LoyaltyRewards.GetManualRewardsForMemberRequest) As Responses.LoyaltyRewards.GetManualRewardsForMemberResponse
        Function GetManualReward(request As Requests.LoyaltyRewards.GetManualRewardRequest) As Responses.LoyaltyRewards.GetManualRewardResponse
        Function PurchaseManualReward(request As Requests.LoyaltyRewards.PurchaseManualRewardRequest) As Responses.LoyaltyRewards.PurchaseManualRewardResponse
    End Interface

    Public Interface IMaxPaymentAttemptsService
        Function IsMaxPaymentAttemptsExceeded(userSessionId As String) As Boolean
    End Interface

    Public Interface IMembershipProgramService
    End Interface

    Public Interface IMobileDeviceService
    End Interface

    Public Interface IMovieService
    End Interface

    Public Interface IOnlineVoucherValidationService
    End Interface

    Public Interface IOrderCancellationService
        Sub CancelOrder(userSessionId As String)
    End Interface

    Public Interface IOrderConcessionService
        Sub SaveAllConcessionsAddedToOrder(order As Order, webOrder As WebClient.Order)
        Function Map(item As ConcessionItem, quantity As Integer) As Concession
        Sub AddGiftStoreConcessions(order As Order, delivery As OrderDelivery, concessions As IEnumerable(Of Concession), isGift As Boolean)
        Sub SetDefaultDeliveryMethod(order As Order)
        Sub SetDeliveryMethod(order As Order, deliveryMethodCode As String)
        Sub UpdateDeliveryDetails(order As Order, delivery As OrderDelivery)
    End Interface

    Public Interface IOrderConfirmService
        Sub FinaliseOrderBeforePayments(order As Order, orderVersionTracker As IClientOrderVersionTracker, isUnpaidBooking As Boolean)
        Function Validate(order As Order, fields As ConfirmOrderFields) As ValidationResult(Of OrderConfirmValidationResult)
        Function StartPaymentProcess(order As Order, fields As ConfirmOrderFields, paymentMethods As PaymentMethods, returnUrl As String, isPrimaryLanguage As Boolean, orderVersionTracker As IClientOrderVersionTracker) As StartPaymentProcessResult
        Function GetConfirmOrderFieldsForOrder(order As Order) As ConfirmOrderFields
    End Interface

    Public Class OrderConfirmValidationResult
        Public Property LoyaltyMemberIsBannedFromMakingUnpaidBookings As Boolean
        Public Property LoyaltyThresholdNumberOfUncollectedUnpaidBookings As Integer?
        Public Property LoyaltyLimitInDaysForUncollectedUnpaidBookings As Integer?
        Public Property LoyaltyMemberIsBannedFromMakingUnpaidBookingsUntil As Date?
        Public Property LoyaltyMembershipNotFoundForCardNumber As Boolean
    End Class

    Public Enum PaymentProcessType
        ExternallyHostedPaymentRequired
        VistaHostedPaymentRequired
        PaymentNotRequired
    End Enum

    Public Class StartPaymentProcessResult
        Public Property Succeeded As Boolean
        Public Property PaymentProcessType As PaymentProcessType
        Public Property ExternallyHostedPaymentUrl As String
        Public Property UnpaidBookingsNoLongerAvailable As Boolean
    End Class

    Public Interface IOrderDeliveryAddressConfigurationService
        Function GetDeliveryFieldsMetadata() As Web.Metadata.FieldMetadata(Of OrderDeliveryAddress)
        Function GetBillingFieldsMetadata() As Web.Metadata.FieldMetadata(Of OrderDeliveryAddress)
    End Interface

    Public Interface IOrderLoyaltyService
        Sub RefreshLoyaltyMemberData(order As Order)
    End Interface

    Public Interface IOrderPaymentService
        Function CanSaveCardToWalletForOrder(order As Order) As Boolean
        Function ValidatePaymentFields(fields As PaymentFields) As ValidationResult(Of IEnumerable(Of String))
        Function PayForEntireOrder(order As Order, fields As PaymentFields, headers As HttpHeaderPaymentInfo, languageTag As String) As OrderPaymentResult
        Sub UpdateWebPaymentData(order As Order, fields As PaymentFields)
        Function GetPaymentMethodsForOrder(order As Order) As PaymentMethods
        Function CompleteOrderWithNonRedirectPayment(order As Order, cinema As Cinema, fields As ConfirmOrderFields, orderVersionTracker As IClientOrderVersionTracker, isPrimaryLanguage As Boolean) As OrderPaymentResult
    End Interface

    Public Class OrderPaymentResult
        Public Property IsSuccessful As Boolean
        Public Property Requires3dRedirect As Boolean
        Public Property ThreeDRedirectData As IDictionary(Of String, String)
        Public Property PaymentDeclined As Boolean
        Public Property PaymentDeclinedMessage As String
        Public Property PaymentDeclinedErrorCode As Integer
        Public Property IsPostChargeError As Boolean
        Public Property IsDuplicatePaymentError As Boolean
        Public Property LoyaltyPointsBalanceUpdateString As String
        Public Property CardBalance As Integer
    End Class

    Public Interface IOrderService
        Function GetInProgressOrder(propertiesToLoad As OrderPropertiesToLoad) As Order
        Function GetEntireInProgressOrder(loyaltyMemberContext As ILoyaltyMemberContext) As Order
        Function OrderRequiresDeliveryInformation(order As Order) As Boolean
        Function GetOrderPurchaseType(order As Order) As OrderPurchaseType
    End Interface

    ''' <summary>What to load with an order besides its sessions and totals.</summary>
    Public Class OrderPropertiesToLoad
        Public Property Tickets As Boolean
        Public Property Concessions As Boolean
        Public Property Deliveries As Boolean
    End Class

    Public Interface IOrderSessionService
        Function IsSeatSelectionRequriedForOrderSession(orderSession As SessionOrder, cinema As Cinema) As Boolean
    End Interface

    Public Interface IOrderTicketService
        Function GetGroupedTicketList(tickets As IEnumerable(Of Ticket)) As IEnumerable(Of GroupedTicket)
    End Interface

    Public Interface IOrderTicketsValidationService
        Function ValidateAddTicketsToOrder(tickets As List(Of WebClient.TicketData), session As Session, webOrder As WebClient.Order, cinema As Cinema, loyaltyMemberContext As ILoyaltyMemberContext) As ValidationResult(Of AddTicketsToOrderValidationResult)
        Function ValidateOrderTicketsAtCinemaResult(returnCode As Integer, session As WebClient.Session, outcome As String) As ValidationResult(Of OrderTicketsAtCinemaResult)
        Function ValidateReserveSeatsAtCinemaResult(returnCode As Integer) As ValidationResult(Of ReserveSeatsAtCinemaResult)
    End Interface

    Public Class AddTicketsToOrderValidationResult
        Public Property MaxTicketQtyPerOrderExceeded As Boolean
        Public Property MaximumNumberOfTicketsAllowed As Integer
        Public Property TicketsSpanMultipleAreas As Boolean
        Public Property InsufficientLoyaltyPoints As Boolean
        Public Property MaxMemberCardTicketQtyExceeded As Boolean
        Public Property MaximumNumberOfMemberTicketsAllowed As Integer
        Public Property MaxMemberCardTicketTypesExceeded As Boolean
        Public Property ThirdPartyMemberTicketValidation As ValidateThirdPartyMemberTicketsResult
        Public Property MaxDynamicallyPricedTicketQtyPerOrderExceeded As Boolean
        Public Property MaximumNumberOfDynamicallyPricedTicketsAllowed As Integer
        Public Property MemberTicketsMustBeOrderedSeperately As Boolean
        Public Property TicketPromotionsNotValid As Boolean
    End Class

    Public Class ValidateThirdPartyMemberTicketsResult
        Public Property CardNumberRequired As Boolean
        Public Property ApprovalDenied As Boolean
        Public Property ApprovalDeniedReason As String
    End Class

    Public Class OrderTicketsAtCinemaResult
        Public Property DynamicTicketUnavailableForSale As Boolean
        Public Property InsufficientTicketsRemainingForSession As Boolean
        Public Property LoyaltyTicketRequiresMemberLogin As Boolean
        Public Property UnableToAllocateAllSeatsInASingleRow As Boolean
    End Class

    Public Class ReserveSeatsAtCinemaResult
        Public Property UnableToAllocateSeats As Boolean
    End Class

    Public Interface IOrderTimeoutService
        Function IsOrderCancellableFromTimeout(order As Order, orderLastUpdatedTime As Date?) As Boolean
    End Interface

    Public Interface IOrderValidationService
        Function ValidateForAddSessionToOrder(order As Order, session As Session, orderVersionTracker As IClientOrderVersionTracker) As ValidationResult(Of OrderErrors)
        Function Validate(order As Order, orderVersionTracker As IClientOrderVersionTracker) As ValidationResult(Of OrderErrors)
    End Interface

    Public Interface IPaymentFieldConfigurationService
        Function GetPaymentFieldsMetadata() As Web.Metadata.FieldMetadata(Of PaymentFields)
    End Interface

    Public Interface IRestLoyaltyService
        Function GetMember(userSessionId As String) As Responses.GetMemberResponse
    End Interface

    Public Interface ISalesProfileService
    End Interface

    Public Interface IScheduledFilmSessionService
    End Interface

    Public Interface ISessionAreaCategoryService
        Function GetIsAllocatedByCinemaSession(session As Session) As IDictionary(Of String, Boolean)
    End Interface

    Public Interface ISessionExpiryService
    End Interface

    Public Interface ISessionService
    End Interface

    Public Interface ISessionTicketTypeValidationService
    End Interface

    Public Interface ISimilarSessionTicketPriceGroupingService
        Function GetTodaysSimilarSessions(session As Session, salesChannel As String) As SimilarTicketPriceGroupedSessions
    End Interface

    Public Class SimilarTicketPriceGroupedSessions
        Public Property Sessions As IEnumerable(Of Session)
        Public Property CheapestTicketPriceSessionGrouping As IGrouping(Of SessionTicketType, Session)

        Public ReadOnly Property HasAny As Boolean
            Get
                Return Sessions.Any()
            End Get
        End Property

        Public ReadOnly Property IsCheapestTicketAvailableForAllSimilarSessions As Boolean
            Get
                Return CheapestTicketPriceSessionGrouping IsNot Nothing AndAlso CheapestTicketPriceSessionGrouping.Count() = Sessions.Count()
            End Get
        End Property
    End Class

    Public Interface ISiteGroupService
    End Interface

    Public Interface ITicketDataService
        Function GetTicketsForSession(session As Session, options As GetTicketsForSessionOptions) As IEnumerable(Of SessionTicketType)
        Sub LoadChildTickets(cinemaId As String, priceGroupCode As String, ticketTypes As IEnumerable(Of SessionTicketType))
        Function GetSingleTicketTypeForSession(ticketTypeCode As String, session As Session, includeTicketPriceFees As Boolean, salesChannel As String) As SessionTicketType
    End Interface

    Public Class GetTicketsForSessionOptions
        Public Property SalesChannelFilter As String
        Public Property LoyaltyMemberContext As ILoyaltyMemberContext
        Public Property IncludeTicketPriceFees As Boolean
    End Class

    Public Interface ITicketingProcessConcessionItemService
        Function CinemaHasConcessionItemsForSaleForTicketingProcess(cinema As Cinema) As Boolean
        Function GetConcessionsForTicketingProcess(cinema As Cinema) As IEnumerable(Of ConcessionItem)
    End Interface

    Public Interface IThirdPartyMemberTicketValidationService
        Function ValidateThirdPartyMemberTicket(request As ThirdPartyMemberTickets.ValidateThirdPartyMemberTicketRequest) As ThirdPartyMemberTickets.ValidateThirdPartyMemberTicketResponse
    End Interface

    ''' <summary>How a sent e-mail went; the numbers are the site's own EmailResult's.</summary>
    Public Enum EmailResult
        SUCCESS = 0
        SUCCESSNOATTACH = 1
        FAIL = 5
    End Enum

    ''' <summary>An SMS ticket to send; Outcome tells how the sending went.</summary>
    Public Class SMSTicketParams
        Public Property PhoneNumber As String
        Public Property BarcodeBookingNum As String
        Public Property BodyText As String
        Public Property MobileMake As String
        Public Property MobileModel As String
        Public Property SessionMovieName As String
        Public Property SessionCinemaName As String
        Public Property SessionDateTime As Date
        Public Property Outcome As String
    End Class

    ''' <summary>The order values the payment-finish step passes on (SMS ticket and session display).</summary>
    Public Class PaymentFinishOrderDetails
        Public Property CustomerPhone As String
        Public Property BarcodeBookingNumber As String
        Public Property SMSBodyText As String
        Public Property SMSMovieName As String
        Public Property SMSCinemaName As String
        Public Property SMSSessionDateTime As Date
        Public Property SessionDisplayDate As String
        Public Property SessionDisplayTime As String
    End Class

    ''' <summary>Makes mobile passes of a pass type for a booking: one per order, carrying its booking number.</summary>
    Public Class PassGenerationService
        Public Sub New(service As PassManagement.Service, engine As Data.DCEngine)
        End Sub

        Public Function GetPassesForOrder(passType As String, order As Order, useAlternateLanguage As Boolean) As IEnumerable(Of PassManagement.Contracts.Pass)
            Dim content = String.Format("{0} {1} {2}", passType, order.CinemaId, order.BookingNumber)
            Return {New PassManagement.Contracts.Pass(passType & "-" & order.BookingNumber, "txt", System.Text.Encoding.UTF8.GetBytes(content))}
        End Function
    End Class

    Public Interface IUserLanguageService
        Function IsAltLang() As Boolean
        Function IsPrimaryLang() As Boolean
        Function GetUserLanguageContext() As UserLanguageContext
    End Interface

    Public Class UserLanguageContext
        Public Property UserLanguageTag As String
    End Class

    Public Interface IUserSessionService
        Function GetUserSessionId() As String
        Sub SetUserSessionId(userSessionId As String)
        Sub ResetUserSession()
    End Interface

    Public Interface IVoucherService
        Function ValidateVoucherBarcode(voucherBarcode As String, session As Session, order As Order) As ValidationResult(Of VoucherBarcodeValidationResult)
        Function RequiresPIN(voucherBarcode As String) As Boolean
        Function IsCorrectPIN(voucherBarcode As String, voucherPIN As String) As Boolean
        Function GetVoucherTicketType(voucherBarcode As String, session As Session) As SessionTicketType
    End Interface

    Public Class VoucherBarcodeValidationResult
        Public Property UserFriendlyErrorMessage As String
        Public Property BarcodeAlreadyExistsInOrder As Boolean
        Public Property IsInvalidBarcode As Boolean
        Public Property IsNotAvailableForSalesChannel As Boolean
        Public Property ComplimentaryTicketIsInvalidForSession As Boolean
        Public Property LoyaltyTicketRequiresMemberLogin As Boolean
    End Class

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

        Private ReadOnly _configurationService As IConfigurationService

        Public Sub New(configurationService As IConfigurationService)
            _configurationService = configurationService
        End Sub

        ''' <summary>Print-at-home tickets, as appSetting PrintAtHome allows them: ALL, or a list of cinema ids.</summary>
        Public Function IsCinemaPrintAtHomeAllowed(cinema As Cinema) As Boolean Implements ICinemaService.IsCinemaPrintAtHomeAllowed
            Dim allowed = If(ConfigurationManager.AppSettings("PrintAtHome"), "")
            Return allowed = "ALL" OrElse allowed.Split(";"c).Contains(cinema.ID)
        End Function

        ''' <summary>
        ''' The sales server seats a group side by side itself wherever a row has room.
        ''' </summary>
        Public Function CinemaAllowsAutomaticSeatAllocation(cinema As Cinema) As Boolean Implements ICinemaService.CinemaAllowsAutomaticSeatAllocation
            Return True
        End Function

        ''' <summary>The cinema, or Nothing for an unknown id.</summary>
        Public Function GetById(cinemaId As String) As Cinema Implements ICinemaService.GetById
            Dim cinema = StandIn.CinemaServer.Current.FindCinema(cinemaId)
            Return If(cinema Is Nothing, Nothing, StandIn.ToCinema(cinema))
        End Function

        ''' <summary>The cinemas' online gift store, or Nothing when the gift stores are not shown.</summary>
        Public Function GetGiftStore() As Cinema Implements ICinemaService.GetGiftStore
            Dim giftStore = StandIn.CinemaServer.Current.Cinemas.FirstOrDefault(Function(c) c.IsGiftStore)
            Return If(giftStore Is Nothing OrElse Not _configurationService.DisplayGiftStores, Nothing, StandIn.ToCinema(giftStore))
        End Function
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

        ''' <summary>
        ''' Prices the order's concessions (but rewards and those of a promotion code) for its member:
        ''' at their club's member price where the item has one, else (and with no member) at the item's price.
        ''' </summary>
        Public Sub ApplyPromotionsToOrderConcessions(order As Order) Implements IConcessionPromotionService.ApplyPromotionsToOrderConcessions
            Dim server = StandIn.CinemaServer.Current
            For Each concession In order.AllConcessions.Where(Function(c) Not c.RecognitionId.HasValue AndAlso String.IsNullOrEmpty(c.PromotionCode))
                Dim item = server.ConcessionItems.First(Function(i) i.CinemaId = order.CinemaId AndAlso i.Id = concession.ItemId)
                concession.PriceInCents = If(If(order.LoyaltyMember Is Nothing, Nothing, server.GetMemberPrice(order.LoyaltyMember.ClubID, item.Id, item.PriceInCents)), item.PriceInCents)
            Next
        End Sub

        ''' <summary>The loyalty promotions: each item (but rewards) with a member price of the member's club gets it as its promotion price.</summary>
        Public Sub ApplyPromotionsToConcessions(items As List(Of ConcessionItem), member As LoyaltyMember, cinemaId As String, sessionId As String) Implements IConcessionPromotionService.ApplyPromotionsToConcessions
            For Each item In items.Where(Function(i) Not i.IsRecognition)
                Dim price = StandIn.CinemaServer.Current.GetMemberPrice(member.ClubID, item.Id, item.PriceInCents)
                If price.HasValue Then item.PromotionPriceInCents = price
            Next
        End Sub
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

        Public ReadOnly Property SendBookingConfirmationEmails As Boolean Implements IConfigurationService.SendBookingConfirmationEmails
            Get
                Return Setting("SendBookingConfirmationEmails") = "Y"
            End Get
        End Property

        Public ReadOnly Property SendPrintAtHomeTicketWithEmail As Boolean Implements IConfigurationService.SendPrintAtHomeTicketWithEmail
            Get
                Return Setting("SendPrintAtHomeTicketWithEmail") = "Y"
            End Get
        End Property

        ''' <summary>A second data language is set up.</summary>
        Public ReadOnly Property IsDualLanguage As Boolean Implements IConfigurationService.IsDualLanguage
            Get
                Return AlternateDataLanguage <> ""
            End Get
        End Property

        ''' <summary>What goes between a seat's row and number, e.g. "B-3".</summary>
        Public ReadOnly Property RowSeatSeparator As String Implements IConfigurationService.RowSeatSeparator
            Get
                Return Setting("RowSeatSeparator")
            End Get
        End Property

        Public ReadOnly Property LoyaltyViaSalesServer As Boolean Implements IConfigurationService.LoyaltyViaSalesServer
            Get
                Return ConfigurationManager.AppSettings("LoyaltyViaSalesServer") = "Y"
            End Get
        End Property

        Public Function LoyaltyLocalSettings(clientClass As String) As String Implements IConfigurationService.LoyaltyLocalSettings
            Return If(ConfigurationManager.AppSettings("LoyaltyLocalSettings"), "")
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

        Public ReadOnly Property LoyaltySignInUsingEmail As Boolean Implements IConfigurationService.LoyaltySignInUsingEmail
            Get
                Return Setting("LoyaltySignInUsingEmail") = "Y"
            End Get
        End Property

        Public ReadOnly Property TicketFeeDisplayMode As ETicketFeeDisplayMode Implements IConfigurationService.TicketFeeDisplayMode
            Get
                Return DirectCast([Enum].Parse(GetType(ETicketFeeDisplayMode), Setting("TicketFeeDisplayMode")), ETicketFeeDisplayMode)
            End Get
        End Property

        Public ReadOnly Property VoucherTextFormat As VoucherTextFormat Implements IConfigurationService.VoucherTextFormat
            Get
                Return DirectCast([Enum].Parse(GetType(VoucherTextFormat), Setting("VoucherTextFormat")), VoucherTextFormat)
            End Get
        End Property

        Public ReadOnly Property PrimaryLanguageCultureInfo As CultureInfo Implements IConfigurationService.PrimaryLanguageCultureInfo
            Get
                Return CultureInfo.GetCultureInfo(PrimaryDataLanguage)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The confirm page's customer fields: the system settings ConfirmOrderDisplayedFields and
    ''' ConfirmOrderRequiredFields list them (Name;Email;Phone;AgreeToTerms); labels from the texts.
    ''' </summary>
    Public Class ConfirmOrderFieldConfigurationService
        Implements IConfirmOrderFieldConfigurationService

        Private ReadOnly _configurationRepository As IConfigurationRepository

        Public Sub New(configurationRepository As IConfigurationRepository)
            _configurationRepository = configurationRepository
        End Sub

        Public Function GetConfirmOrderFieldsMetadata(loyaltyMember As LoyaltyMember) As Web.Metadata.FieldMetadata(Of ConfirmOrderFields) Implements IConfirmOrderFieldConfigurationService.GetConfirmOrderFieldsMetadata
            Dim displayed = If(_configurationRepository.GetSystemSetting(Of String)("ConfirmOrderDisplayedFields"), "").Split(";"c)
            Dim required = If(_configurationRepository.GetSystemSetting(Of String)("ConfirmOrderRequiredFields"), "").Split(";"c)
            Dim field = Function(name As String) New Web.Metadata.InputFieldMetadata With {.IsDisplayed = displayed.Contains(name), .IsRequired = required.Contains(name),
                .IsEmail = name = "Email", .LabelText = Web.Language.LanguageManager.GetText("ConfirmOrderFields", name)}
            Dim metadata As New Web.Metadata.FieldMetadata(Of ConfirmOrderFields)
            metadata.Add(Function(f) f.Name, field("Name"))
            metadata.Add(Function(f) f.Email, field("Email"))
            metadata.Add(Function(f) f.Phone, field("Phone"))
            metadata.Add(Function(f) f.AgreeToTerms, field("AgreeToTerms"))
            Return metadata
        End Function
    End Class

    ''' <summary>
    ''' System setting EnableDuplicatePaymentPrevention: a cancelled order's visitor starts a new
    ''' user session, so a payment still under way for the old one cannot land on a new order.
    ''' </summary>
    Public Class DuplicatePaymentService
        Implements IDuplicatePaymentService

        Private ReadOnly _configurationRepository As IConfigurationRepository

        Public Sub New(configurationRepository As IConfigurationRepository)
            _configurationRepository = configurationRepository
        End Sub

        Public Function EnableDuplicatePaymentPrevention() As Boolean Implements IDuplicatePaymentService.EnableDuplicatePaymentPrevention
            Return _configurationRepository.GetSystemSetting(Of String)("EnableDuplicatePaymentPrevention") = "Y"
        End Function
    End Class

    Public Class DynamicTicketAvailabilityService
        Implements IDynamicTicketAvailabilityService

        ''' <summary>
        ''' The stand-in sales server works availability out on every request, so there is nothing to refresh.
        ''' </summary>
        Public Sub RefreshTicketAvailabilityForSession(cinema As Cinema, session As Session) Implements IDynamicTicketAvailabilityService.RefreshTicketAvailabilityForSession
        End Sub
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

        Public Function FormatLtyPoints(points As Decimal, decimalPlaces As Integer?, Optional alwaysShowDecimals As Boolean = False) As String Implements IFormattingService.FormatLtyPoints
            Return points.ToString("N" & If(decimalPlaces, If(alwaysShowDecimals, 2, 0)), CultureInfo.InvariantCulture)
        End Function

        Public Function FormatDate(value As DateTime) As String Implements IFormattingService.FormatDate
            Return value.ToString("d MMM yyyy", CultureInfo.InvariantCulture)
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

    ''' <summary>The gift store's items, sold without a session.</summary>
    Public Class GiftStoreService
        Implements IGiftStoreService

        Public Function GetConcessionsForGeneralSales() As IEnumerable(Of ConcessionItem) Implements IGiftStoreService.GetConcessionsForGeneralSales
            Dim server = StandIn.CinemaServer.Current
            Return server.ConcessionItems.Where(Function(c) server.FindCinema(c.CinemaId).IsGiftStore).Select(AddressOf StandIn.ToConcessionItem).ToList()
        End Function
    End Class

    ''' <summary>An order's card may be declined at most appSetting MaxPaymentAttemps times (3 without it).</summary>
    Public Class MaxPaymentAttemptsService
        Implements IMaxPaymentAttemptsService

        Public Function IsMaxPaymentAttemptsExceeded(userSessionId As String) As Boolean Implements IMaxPaymentAttemptsService.IsMaxPaymentAttemptsExceeded
            Dim maximum As Integer
            If Not Integer.TryParse(ConfigurationManager.AppSettings("MaxPaymentAttemps"), maximum) Then maximum = 3
            Dim record = StandIn.CinemaServer.Current.GetOrder(userSessionId)
            Return record IsNot Nothing AndAlso record.FailedPaymentAttempts >= maximum
        End Function
    End Class

    Public Class MobileDeviceService
        Implements IMobileDeviceService
    End Class

    Public Class MovieService
        Implements IMovieService
    End Class

    Public Class OnlineVoucherValidationService
        Implements IOnlineVoucherValidationService
    End Class

    Public Class OrderCancellationService
        Implements IOrderCancellationService

        ''' <summary>Cancels the user session's order at the server, which frees what it held.</summary>
        Public Sub CancelOrder(userSessionId As String) Implements IOrderCancellationService.CancelOrder
            StandIn.CinemaServer.Current.CancelOrder(userSessionId)
        End Sub
    End Class

    Public Class OrderConcessionService
        Implements IOrderConcessionService

        ''' <summary>Stores the concessions of each of the order's sessions, as the order holds them now, with the web-client order.</summary>
        Public Sub SaveAllConcessionsAddedToOrder(order As Order, webOrder As WebClient.Order) Implements IOrderConcessionService.SaveAllConcessionsAddedToOrder
            For Each sessionRecord In webOrder.Record.Sessions
                Dim orderSession = order.Sessions.FirstOrDefault(Function(s) s.Id = sessionRecord.SessionId)
                If orderSession IsNot Nothing Then sessionRecord.Concessions = orderSession.Concessions.Select(Function(c) StandIn.ToConcessionRecord(c, sessionRecord.SessionId)).ToList()
            Next
            webOrder.PersistOrder("")
        End Sub

        ''' <summary>
        ''' The quantity of the item as an order concession, at the item's promotion price when a
        ''' promotion code gave it one.
        ''' </summary>
        ''' <summary>Gives the order the first delivery method when it has none.</summary>
        Public Sub SetDefaultDeliveryMethod(order As Order) Implements IOrderConcessionService.SetDefaultDeliveryMethod
            Dim posted = order.GiftStoreConcessions.Any(Function(c) Not c.IsElectronicallyDelivered)
            If String.IsNullOrEmpty(order.DeliveryMethodCode) Then SetDeliveryMethod(order, StandIn.CinemaServer.Current.DeliveryMethods.First(Function(m) m.IsElectronic <> posted).Code)
        End Sub

        ''' <summary>Stores how the order's items are delivered; an unknown method is refused.</summary>
        Public Sub SetDeliveryMethod(order As Order, deliveryMethodCode As String) Implements IOrderConcessionService.SetDeliveryMethod
            Dim server = StandIn.CinemaServer.Current
            If Not server.DeliveryMethods.Any(Function(m) m.Code = deliveryMethodCode) Then Throw New ArgumentException("Unknown delivery method " & deliveryMethodCode)
            Dim record = server.GetOrder(order.UserSessionId)
            record.DeliveryMethodCode = deliveryMethodCode
            server.SaveOrder(record)
            order.DeliveryMethodCode = deliveryMethodCode
        End Sub

        ''' <summary>Stores the recipient, sender and message of one of the order's deliveries.</summary>
        Public Sub UpdateDeliveryDetails(order As Order, delivery As OrderDelivery) Implements IOrderConcessionService.UpdateDeliveryDetails
            Dim server = StandIn.CinemaServer.Current
            Dim record = server.GetOrder(order.UserSessionId)
            record.Deliveries(record.Deliveries.FindIndex(Function(d) d.Code = delivery.Code)) = StandIn.ToDeliveryRecord(delivery)
            server.SaveOrder(record, isChange:=False)
        End Sub

        Public Function Map(item As ConcessionItem, quantity As Integer) As Concession Implements IOrderConcessionService.Map
            Return New Concession With {.ItemId = item.Id, .Quantity = quantity, .PriceInCents = If(item.PromotionPriceInCents, item.PriceInCents),
                .Description = item.Description, .DescriptionAlt = item.DescriptionAlt, .RecognitionId = item.RecognitionId, .PromotionCode = item.PromotionActivationCode}
        End Function

        ''' <summary>
        ''' Adds gift-store items to the order with their delivery, which takes the next delivery code
        ''' when it has none; the order's gift-store items are stored with OrderService.OrderGiftStoreConcessions.
        ''' </summary>
        Public Sub AddGiftStoreConcessions(order As Order, delivery As OrderDelivery, concessions As IEnumerable(Of Concession), isGift As Boolean) Implements IOrderConcessionService.AddGiftStoreConcessions
            If String.IsNullOrEmpty(delivery.Code) Then delivery.Code = CStr(order.Deliveries.Count + 1)
            If Not order.Deliveries.Contains(delivery) Then order.Deliveries.Add(delivery)
            Dim items = StandIn.CinemaServer.Current.ConcessionItems
            For Each concession In concessions
                order.GiftStoreConcessions.Add(New GiftStoreConcession With {.ItemId = concession.ItemId, .Quantity = concession.Quantity, .PriceInCents = concession.PriceInCents,
                    .Description = concession.Description, .DescriptionAlt = concession.DescriptionAlt, .DeliveryCode = delivery.Code, .IsGift = isGift,
                    .IsElectronicallyDelivered = items.First(Function(i) i.Id = concession.ItemId).IsElectronic})
            Next
        End Sub
    End Class

    Public Class OrderConfirmService
        Implements IOrderConfirmService

        Private ReadOnly _fieldConfigurationService As IConfirmOrderFieldConfigurationService

        Public Sub New(fieldConfigurationService As IConfirmOrderFieldConfigurationService)
            _fieldConfigurationService = fieldConfigurationService
        End Sub

        ''' <summary>
        ''' The required customer fields must be filled in (terms agreed to, when required); a loyalty
        ''' card number must belong to a member.
        ''' </summary>
        Public Function Validate(order As Order, fields As ConfirmOrderFields) As ValidationResult(Of OrderConfirmValidationResult) Implements IOrderConfirmService.Validate
            If fields.IsLoyaltyMember AndAlso Not StandIn.CinemaServer.Current.LoyaltyMembers.Any(Function(m) m.CardNumber = fields.LoyaltyCardNumber) Then
                Return New ValidationResult(Of OrderConfirmValidationResult) With {.ValidationError = New OrderConfirmValidationResult With {.LoyaltyMembershipNotFoundForCardNumber = True}}
            End If
            Dim metadata = _fieldConfigurationService.GetConfirmOrderFieldsMetadata(order.LoyaltyMember)
            Dim values As New Dictionary(Of String, Boolean) From {{"Name", Not String.IsNullOrWhiteSpace(fields.Name)}, {"Email", Not String.IsNullOrWhiteSpace(fields.Email)},
                {"Phone", Not String.IsNullOrWhiteSpace(fields.Phone)}, {"AgreeToTerms", fields.AgreeToTerms}}
            If values.Any(Function(v) metadata(v.Key).IsRequired AndAlso Not v.Value) Then
                Return New ValidationResult(Of OrderConfirmValidationResult) With {.ValidationError = New OrderConfirmValidationResult}
            End If
            Return New ValidationResult(Of OrderConfirmValidationResult)()
        End Function

        ''' <summary>
        ''' Keeps the customer's details with the order and marks its payment as started; fails when
        ''' the order has changed since the page was built. Nothing to pay, or a wallet card, needs no
        ''' payment page; an external payment method is not offered by this cinema.
        ''' </summary>
        Public Function StartPaymentProcess(order As Order, fields As ConfirmOrderFields, paymentMethods As PaymentMethods, returnUrl As String, isPrimaryLanguage As Boolean, orderVersionTracker As IClientOrderVersionTracker) As StartPaymentProcessResult Implements IOrderConfirmService.StartPaymentProcess
            Dim server = StandIn.CinemaServer.Current
            Dim record = server.GetOrder(order.UserSessionId)
            Dim pageVersion = orderVersionTracker.GetClientOrderLastUpdatedTime()
            If record Is Nothing OrElse (pageVersion.HasValue AndAlso pageVersion.Value <> record.LastUpdated) OrElse Not String.IsNullOrEmpty(fields.WebRedirectPaymentMethod) Then
                Return New StartPaymentProcessResult
            End If
            record.CustomerName = fields.Name
            record.CustomerEmail = fields.Email
            record.CustomerPhone = fields.Phone
            record.WebPaymentData("OrderWP_strSMSChecked") = If(fields.SendSMSConfirmation, "Y", "N")
            record.PaymentStarted = True
            server.SaveOrder(record)
            Dim type = If(Not paymentMethods.PaymentIsRequired OrElse fields.IsPayOnPickup OrElse fields.IsCardWalletPayment, PaymentProcessType.PaymentNotRequired, PaymentProcessType.VistaHostedPaymentRequired)
            Return New StartPaymentProcessResult With {.Succeeded = True, .PaymentProcessType = type}
        End Function

        Public Function GetConfirmOrderFieldsForOrder(order As Order) As ConfirmOrderFields Implements IOrderConfirmService.GetConfirmOrderFieldsForOrder
            Dim record = StandIn.CinemaServer.Current.GetOrder(order.UserSessionId)
            Return New ConfirmOrderFields With {.Name = record?.CustomerName, .Email = record?.CustomerEmail, .Phone = record?.CustomerPhone}
        End Function

        ''' <summary>
        ''' Settles the order's totals before it is paid: the delivery fee of its delivery method when
        ''' it holds gift-store items to post, else none. The order takes its stored items and the new totals.
        ''' </summary>
        Public Sub FinaliseOrderBeforePayments(order As Order, orderVersionTracker As IClientOrderVersionTracker, isUnpaidBooking As Boolean) Implements IOrderConfirmService.FinaliseOrderBeforePayments
            Dim server = StandIn.CinemaServer.Current
            Dim record = server.GetOrder(order.UserSessionId)
            Dim method = server.DeliveryMethods.FirstOrDefault(Function(m) m.Code = record.DeliveryMethodCode)
            record.FreightInCents = If(method IsNot Nothing AndAlso record.GiftStoreConcessions.Any(Function(c) Not c.IsElectronic), method.FeeInCents, 0)
            server.SaveOrder(record)
            order.GiftStoreConcessions = record.GiftStoreConcessions.Select(AddressOf StandIn.ToGiftStoreConcession).ToList()
            order.FreightValueInCents = record.FreightInCents
            order.TotalPrice = StandIn.OrderTotalInCents(record)
            order.LastUpdatedTime = record.LastUpdated
            orderVersionTracker?.SetClientOrderLastUpdatedTime(record.LastUpdated)
        End Sub
    End Class

    Public Class OrderDeliveryAddressConfigurationService
        Implements IOrderDeliveryAddressConfigurationService

        ''' <summary>The address posted items go to: name, street, town, postcode and country, all required.</summary>
        Public Function GetDeliveryFieldsMetadata() As Web.Metadata.FieldMetadata(Of OrderDeliveryAddress) Implements IOrderDeliveryAddressConfigurationService.GetDeliveryFieldsMetadata
            Return AddressFields(True)
        End Function

        ''' <summary>The billing address, when it is not the delivery address: the same fields, none required.</summary>
        Public Function GetBillingFieldsMetadata() As Web.Metadata.FieldMetadata(Of OrderDeliveryAddress) Implements IOrderDeliveryAddressConfigurationService.GetBillingFieldsMetadata
            Return AddressFields(False)
        End Function

        Private Shared Function AddressFields(required As Boolean) As Web.Metadata.FieldMetadata(Of OrderDeliveryAddress)
            Dim field = Function(name As String, isRequired As Boolean) New Web.Metadata.InputFieldMetadata With {.IsDisplayed = True, .IsRequired = required AndAlso isRequired,
                .LabelText = Web.Language.LanguageManager.GetText("DeliveryAddressFields", name)}
            Dim metadata As New Web.Metadata.FieldMetadata(Of OrderDeliveryAddress)
            metadata.Add(Function(f) f.Name, field("Name", True))
            metadata.Add(Function(f) f.Address1, field("Address1", True))
            metadata.Add(Function(f) f.Address2, field("Address2", False))
            metadata.Add(Function(f) f.Town, field("Town", True))
            metadata.Add(Function(f) f.Postcode, field("Postcode", True))
            metadata.Add(Function(f) f.Country, field("Country", True))
            Return metadata
        End Function
    End Class

    ''' <summary>
    ''' Card payments through the payment gateway (the stand-in server): a card is approved when its
    ''' number passes the Luhn check and it has not expired; a card enrolled in 3-D Secure first sends
    ''' its holder to the issuer. Every decline counts towards the order's payment attempts.
    ''' </summary>
    Public Class OrderPaymentService
        Implements IOrderPaymentService

        Private ReadOnly _paymentFieldConfigurationService As IPaymentFieldConfigurationService
        Private ReadOnly _configurationService As IConfigurationService
        Private ReadOnly _formattingService As IFormattingService

        Public Sub New(paymentFieldConfigurationService As IPaymentFieldConfigurationService, configurationService As IConfigurationService, formattingService As IFormattingService)
            _paymentFieldConfigurationService = paymentFieldConfigurationService
            _configurationService = configurationService
            _formattingService = formattingService
        End Sub

        Public Function CanSaveCardToWalletForOrder(order As Order) As Boolean Implements IOrderPaymentService.CanSaveCardToWalletForOrder
            Return order.LoyaltyMember IsNot Nothing
        End Function

        ''' <summary>The required fields must be filled in, the card number be 12 to 19 digits and the security code 3 or 4.</summary>
        Public Function ValidatePaymentFields(fields As PaymentFields) As ValidationResult(Of IEnumerable(Of String)) Implements IOrderPaymentService.ValidatePaymentFields
            Dim metadata = _paymentFieldConfigurationService.GetPaymentFieldsMetadata()
            Dim values As New Dictionary(Of String, String) From {{"CardType", fields.CardType}, {"CardName", fields.CardName}, {"CardNumber", fields.CardNumber},
                {"CardCVC", fields.CardCVC}, {"CardExpiryDate", If(fields.CardExpiryDate.HasValue, "set", "")}}
            Dim errors = values.Where(Function(v) metadata(v.Key).IsRequired AndAlso String.IsNullOrWhiteSpace(v.Value)).
                Select(Function(v) String.Format(Localisation.Payment.FieldRequired, metadata(v.Key).LabelText)).ToList()
            If Not String.IsNullOrEmpty(fields.CardNumber) AndAlso Not Text.RegularExpressions.Regex.IsMatch(fields.CardNumber, "^[0-9]{12,19}$") Then errors.Add(Localisation.Payment.InvalidCardNumber)
            If Not String.IsNullOrEmpty(fields.CardCVC) AndAlso Not Text.RegularExpressions.Regex.IsMatch(fields.CardCVC, "^[0-9]{3,4}$") Then errors.Add(Localisation.Payment.InvalidCardSecurityCode)
            Return New ValidationResult(Of IEnumerable(Of String)) With {.ValidationError = If(errors.Any(), errors, Nothing)}
        End Function

        Public Function PayForEntireOrder(order As Order, fields As PaymentFields, headers As HttpHeaderPaymentInfo, languageTag As String) As OrderPaymentResult Implements IOrderPaymentService.PayForEntireOrder
            Dim server = StandIn.CinemaServer.Current
            Dim declineReason = StandIn.CinemaServer.GetDeclineReason(fields.CardNumber, fields.CardExpiryDate)
            If declineReason IsNot Nothing Then
                server.RecordFailedPayment(order.UserSessionId)
                Return New OrderPaymentResult With {.PaymentDeclined = True, .PaymentDeclinedMessage = declineReason, .PaymentDeclinedErrorCode = StandIn.CinemaServer.PaymentDeclined}
            End If
            If server.IsEnrolledIn3DSecure(fields.CardNumber) Then
                Return New OrderPaymentResult With {.IsSuccessful = True, .Requires3dRedirect = True, .ThreeDRedirectData = New Dictionary(Of String, String) From {
                    {"RedirectUrl", server.Payment.IssuerUrl}, {"PaReq", server.Begin3DSecure(order.UserSessionId, order.TotalPrice)}}}
            End If
            server.RecordPayment(order.UserSessionId, order.TotalPrice, fields.CardType, fields.CardNumber)
            If fields.SaveCardToWallet AndAlso order.LoyaltyMember IsNot Nothing Then
                SyncLock server.WalletCards
                    server.WalletCards.Add(New StandIn.WalletCardData With {.Token = Guid.NewGuid().ToString("N"), .MemberId = order.LoyaltyMember.MemberId,
                        .CardType = fields.CardType, .MaskedCardNumber = New String("*"c, fields.CardNumber.Length - 4) & fields.CardNumber.Substring(fields.CardNumber.Length - 4)})
                End SyncLock
            End If
            Return New OrderPaymentResult With {.IsSuccessful = True}
        End Function

        ''' <summary>
        ''' Keeps the card details for the rest of a 3-D Secure payment: the card number with its
        ''' middle digits masked (they travel in MD), the expiry, and the bank service.
        ''' </summary>
        Public Sub UpdateWebPaymentData(order As Order, fields As PaymentFields) Implements IOrderPaymentService.UpdateWebPaymentData
            Dim server = StandIn.CinemaServer.Current
            Dim record = server.GetOrder(order.UserSessionId)
            Dim number = If(fields.CardNumber, "")
            Dim data = record.WebPaymentData
            data("OrderWP_strBankService") = server.Payment.BankService
            data("OrderWP_strCardType") = fields.CardType
            data("OrderWP_strEmail") = record.CustomerEmail
            data("OrderWP_strCustName") = If(record.CustomerName, fields.CardName)
            data("OrderWP_strPhone") = record.CustomerPhone
            data("OrderWP_strCardNumber") = If(number.Length > 10, number.Substring(0, 6) & New String("."c, number.Length - 10) & number.Substring(number.Length - 4), number)
            data("OrderWP_strCardExpiryMonth") = If(fields.CardExpiryDate.HasValue, fields.CardExpiryDate.Value.ToString("MM"), Nothing)
            data("OrderWP_strCardExpiryYear") = If(fields.CardExpiryDate.HasValue, fields.CardExpiryDate.Value.ToString("yyyy"), Nothing)
            data("OrderWP_strCardIssueNum") = fields.CardIssueNumber
            data("OrderWP_strZipCode") = fields.ZipCode
            data("OrderWP_strGatewayAuthID") = fields.GatewayAuthId
            server.SaveOrder(record)
        End Sub

        ''' <summary>The card payment page always; a signed-in member's wallet cards too.</summary>
        Public Function GetPaymentMethodsForOrder(order As Order) As PaymentMethods Implements IOrderPaymentService.GetPaymentMethodsForOrder
            Dim wallet = If(order.LoyaltyMember Is Nothing, New List(Of WalletCard), StandIn.CinemaServer.Current.WalletCards.Where(Function(c) c.MemberId = order.LoyaltyMember.MemberId).
                Select(Function(c) New WalletCard With {.AccessToken = c.Token, .CardType = c.CardType, .MaskedCardNumber = c.MaskedCardNumber}).ToList())
            Return New PaymentMethods With {.PaymentIsRequired = order.TotalPrice > 0, .CardWallets = wallet}
        End Function

        ''' <summary>
        ''' Completes an order that needs no payment page: one with nothing to pay, or paid with a
        ''' wallet card. The order is booked and gets its booking number; its customer gets the booking
        ''' confirmation e-mail, as when a paid order is completed.
        ''' </summary>
        Public Function CompleteOrderWithNonRedirectPayment(order As Order, cinema As Cinema, fields As ConfirmOrderFields, orderVersionTracker As IClientOrderVersionTracker, isPrimaryLanguage As Boolean) As OrderPaymentResult Implements IOrderPaymentService.CompleteOrderWithNonRedirectPayment
            Dim server = StandIn.CinemaServer.Current
            If order.TotalPrice > 0 Then
                If Not fields.IsCardWalletPayment OrElse fields.CardWalletToPayWith Is Nothing Then Return New OrderPaymentResult
                server.RecordPayment(order.UserSessionId, order.TotalPrice, fields.CardWalletToPayWith.CardType, fields.CardWalletToPayWith.MaskedCardNumber)
            End If
            order.BookingNumber = server.CompleteOrder(order.UserSessionId)
            If _configurationService.SendBookingConfirmationEmails Then
                Dim committed = New Repositories.DCEngine.OrderRepository().GetOrderHistory(order.CinemaId, order.BookingNumber.Value)
                Call New Repositories.DCEngine.OrderTicketRepository().LoadTicketsForOrder(committed)
                Call New Repositories.DCEngine.OrderConcessionRepository().LoadConcessionsForOrder(committed)
                Call New Email.ConfirmationEmail(committed, _formattingService, isPrimaryLanguage).SendConfirmationEmail(Nothing, Nothing, False, False, Nothing)
            End If
            Return New OrderPaymentResult With {.IsSuccessful = True}
        End Function
    End Class

    Public Class OrderSessionService
        Implements IOrderSessionService

        ''' <summary>
        ''' The visitor must choose seats when the session allocates them and some of its tickets have none yet.
        ''' </summary>
        Public Function IsSeatSelectionRequriedForOrderSession(orderSession As SessionOrder, cinema As Cinema) As Boolean Implements IOrderSessionService.IsSeatSelectionRequriedForOrderSession
            Return orderSession IsNot Nothing AndAlso orderSession.IsSeatSelectionAvailable AndAlso Not orderSession.HasSelectedAllSeats
        End Function
    End Class

    Public Class OrderTicketService
        Implements IOrderTicketService

        ''' <summary>
        ''' Tickets of the same type, price, voucher and member card counted as one line.
        ''' </summary>
        Public Function GetGroupedTicketList(tickets As IEnumerable(Of Ticket)) As IEnumerable(Of GroupedTicket) Implements IOrderTicketService.GetGroupedTicketList
            Return tickets.GroupBy(Function(t) String.Join("|", t.TicketTypeCode, t.PriceEachInCents, t.VoucherBarcode, t.ThirdPartyMemberCardNumber, t.LoyaltyRecognitionId)).
                Select(Function(g) New GroupedTicket With {
                    .TicketTypeCode = g.First().TicketTypeCode, .Description = g.First().Description, .DescriptionAlt = g.First().DescriptionAlt,
                    .Quantity = g.Count(), .TotalPriceInCents = g.Sum(Function(t) CLng(t.PriceEachInCents)),
                    .TotalTicketFeeAmountInCentsPerTicket = g.First().TotalTicketFeeAmountInCents, .IsAllocatedSeat = g.First().IsAllocatedSeat,
                    .VoucherBarcode = g.First().VoucherBarcode, .VoucherPIN = g.First().VoucherPIN,
                    .ThirdPartyMembershipName = g.First().ThirdPartyMembershipName, .ThirdPartyMemberCardNumber = g.First().ThirdPartyMemberCardNumber,
                    .ThirdPartyMemberCardHash = g.First().ThirdPartyMemberCardHash}).ToList()
        End Function
    End Class

    ''' <summary>
    ''' Asks the membership provider (the stand-in's provider rules) whether the cards may buy the
    ''' tickets: a card the provider refuses gets nothing; each card buys at most the provider's
    ''' number of tickets per session, counting those all orders already hold; fewer than asked
    ''' for is a partial approval, when the request allows one.
    ''' </summary>
    Public Class ThirdPartyMemberTicketValidationService
        Implements IThirdPartyMemberTicketValidationService

        Public Function ValidateThirdPartyMemberTicket(request As ThirdPartyMemberTickets.ValidateThirdPartyMemberTicketRequest) As ThirdPartyMemberTickets.ValidateThirdPartyMemberTicketResponse Implements IThirdPartyMemberTicketValidationService.ValidateThirdPartyMemberTicket
            Dim server = StandIn.CinemaServer.Current
            Dim response As New ThirdPartyMemberTickets.ValidateThirdPartyMemberTicketResponse With {.IsApproved = True}
            For Each ticket In request.Tickets
                Dim provider = server.MemberProviders.FirstOrDefault(Function(p) p.Name = ticket.MemberProviderName)
                If provider Is Nothing OrElse Not provider.Accepts(ticket.MemberCardNumber) Then
                    Return New ThirdPartyMemberTickets.ValidateThirdPartyMemberTicketResponse With {.MemberProviderMessage = If(provider Is Nothing, "", provider.RefusedMessage)}
                End If
                Dim left = provider.MaxPerSession - server.CountMemberCardTickets(CInt(request.Session.SessionId), ticket.MemberCardNumber)
                Dim approved = Math.Min(ticket.TicketQuantity, left)
                If approved <= 0 OrElse (approved < ticket.TicketQuantity AndAlso Not request.AllowPartialApprovals) Then
                    Return New ThirdPartyMemberTickets.ValidateThirdPartyMemberTicketResponse With {.MemberProviderMessage = String.Format(provider.LimitMessage, provider.MaxPerSession)}
                End If
                If approved < ticket.TicketQuantity Then
                    response.IsPartialApproval = True
                    response.MemberProviderMessage = String.Format(provider.LimitMessage, provider.MaxPerSession)
                End If
                response.MemberTicketApprovals.Add(New ThirdPartyMemberTickets.MemberTicketApproval With {.TicketTypeCode = ticket.TicketTypeCode, .ApprovedQty = approved, .ApprovedPriceInCents = provider.PriceInCents * approved})
            Next
            Return response
        End Function
    End Class

    ''' <summary>
    ''' The order rules for tickets, and the sales server's answers read as validation results.
    ''' </summary>
    ''' <summary>
    ''' The order rules for tickets, and the sales server's answers read as validation results.
    ''' </summary>
    Public Class OrderTicketsValidationService
        Implements IOrderTicketsValidationService

        Private ReadOnly _orderLimitSettings As ITicketOrderLimitClientSettings

        Public Sub New(orderLimitSettings As ITicketOrderLimitClientSettings)
            _orderLimitSettings = orderLimitSettings
        End Sub

        ''' <summary>
        ''' The tickets replace the order's tickets of the session: there must be some, with the
        ''' order's other sessions they may not exceed the maximum per order, and for allocated
        ''' seating they must all sit in one area; a member card ticket needs its card number.
        ''' </summary>
        Public Function ValidateAddTicketsToOrder(tickets As List(Of WebClient.TicketData), session As Session, webOrder As WebClient.Order, cinema As Cinema, loyaltyMemberContext As ILoyaltyMemberContext) As ValidationResult(Of AddTicketsToOrderValidationResult) Implements IOrderTicketsValidationService.ValidateAddTicketsToOrder
            If tickets.Sum(Function(t) t.Qty) = 0 Then Return Invalid(New AddTicketsToOrderValidationResult)
            If tickets.Any(Function(t) Not String.IsNullOrEmpty(t.MMCProviderName) AndAlso String.IsNullOrEmpty(t.MemberTicketCardNumber) AndAlso String.IsNullOrEmpty(t.MemberTicketCardNumberHash)) Then
                Return Invalid(New AddTicketsToOrderValidationResult With {.ThirdPartyMemberTicketValidation = New ValidateThirdPartyMemberTicketsResult With {.CardNumberRequired = True}})
            End If
            Dim otherSessionsQuantity = webOrder.AllTickets.Where(Function(t) CStr(t.SessionId) <> session.SessionId).Count()
            Dim maximum = _orderLimitSettings.MaxTicketsPerOrder
            If otherSessionsQuantity + tickets.Sum(Function(t) t.Qty) > maximum Then
                Return Invalid(New AddTicketsToOrderValidationResult With {.MaxTicketQtyPerOrderExceeded = True, .MaximumNumberOfTicketsAllowed = maximum})
            End If
            Dim server = StandIn.CinemaServer.Current
            Dim sessionData = server.FindSession(CInt(session.SessionId))
            Dim areas = tickets.Select(Function(t) server.GetTicketTypes(sessionData).FirstOrDefault(Function(tt) tt.Code = t.TicketType)).
                Where(Function(tt) tt IsNot Nothing).Select(Function(tt) tt.AreaCategoryCode).Distinct().Count()
            If session.IsAllocatedSeating AndAlso areas > 1 Then
                Return Invalid(New AddTicketsToOrderValidationResult With {.TicketsSpanMultipleAreas = True})
            End If
            Return New ValidationResult(Of AddTicketsToOrderValidationResult)()
        End Function

        Public Function ValidateOrderTicketsAtCinemaResult(returnCode As Integer, session As WebClient.Session, outcome As String) As ValidationResult(Of OrderTicketsAtCinemaResult) Implements IOrderTicketsValidationService.ValidateOrderTicketsAtCinemaResult
            Select Case returnCode
                Case StandIn.CinemaServer.BookingOk
                    Return New ValidationResult(Of OrderTicketsAtCinemaResult)()
                Case StandIn.CinemaServer.BookingMemberRequired
                    Return Invalid(New OrderTicketsAtCinemaResult With {.LoyaltyTicketRequiresMemberLogin = True})
                Case Else
                    Return Invalid(New OrderTicketsAtCinemaResult With {.InsufficientTicketsRemainingForSession = True})
            End Select
        End Function

        Public Function ValidateReserveSeatsAtCinemaResult(returnCode As Integer) As ValidationResult(Of ReserveSeatsAtCinemaResult) Implements IOrderTicketsValidationService.ValidateReserveSeatsAtCinemaResult
            If returnCode = StandIn.CinemaServer.SeatsOk Then Return New ValidationResult(Of ReserveSeatsAtCinemaResult)()
            Return Invalid(New ReserveSeatsAtCinemaResult With {.UnableToAllocateSeats = True})
        End Function

        Private Shared Function Invalid(Of T)(validationError As T) As ValidationResult(Of T)
            Return New ValidationResult(Of T) With {.ValidationError = validationError}
        End Function
    End Class

    Public Class OrderTimeoutService
        Implements IOrderTimeoutService

        ''' <summary>
        ''' True unless the order has changed since the version the timed-out page showed (it has
        ''' been worked on elsewhere and has its own time, so the cart shows it instead); True
        ''' without a version to compare.
        ''' </summary>
        Public Function IsOrderCancellableFromTimeout(order As Order, orderLastUpdatedTime As Date?) As Boolean Implements IOrderTimeoutService.IsOrderCancellableFromTimeout
            Return Not (orderLastUpdatedTime.HasValue AndAlso order.LastUpdatedTime.HasValue AndAlso order.LastUpdatedTime.Value <> orderLastUpdatedTime.Value)
        End Function
    End Class

    Public Class OrderValidationService
        Implements IOrderValidationService

        ''' <summary>
        ''' An order may not change once payment has started, may hold only one cinema's sessions, and
        ''' may not be changed from a page built from an older version of it.
        ''' </summary>
        Public Function ValidateForAddSessionToOrder(order As Order, session As Session, orderVersionTracker As IClientOrderVersionTracker) As ValidationResult(Of OrderErrors) Implements IOrderValidationService.ValidateForAddSessionToOrder
            Dim pageVersion = orderVersionTracker.GetClientOrderLastUpdatedTime()
            Dim errors As New OrderErrors With {
                .PaymentStarted = order.PaymentStarted,
                .CanOnlyOrderItemsForSingleCinema = order.AllTickets.Any() AndAlso order.CinemaId <> "" AndAlso order.CinemaId <> session.CinemaId,
                .OrderModifiedElsewhere = pageVersion.HasValue AndAlso order.LastUpdatedTime.HasValue AndAlso pageVersion.Value <> order.LastUpdatedTime.Value}
            If errors.PaymentStarted OrElse errors.CanOnlyOrderItemsForSingleCinema OrElse errors.OrderModifiedElsewhere Then
                Return New ValidationResult(Of OrderErrors) With {.ValidationError = errors}
            End If
            Return New ValidationResult(Of OrderErrors)()
        End Function

        ''' <summary>
        ''' An order needs a cinema, may not change once payment has started, and may hold at most
        ''' appSetting MaxConcessionItemQuantity of one concession item and concessions worth at most
        ''' appSetting MaxConcessionValueInCents in all.
        ''' </summary>
        Public Function Validate(order As Order, orderVersionTracker As IClientOrderVersionTracker) As ValidationResult(Of OrderErrors) Implements IOrderValidationService.Validate
            Dim maxQuantity, maxValue As Integer
            If Not Integer.TryParse(ConfigurationManager.AppSettings("MaxConcessionItemQuantity"), maxQuantity) Then maxQuantity = Integer.MaxValue
            If Not Integer.TryParse(ConfigurationManager.AppSettings("MaxConcessionValueInCents"), maxValue) Then maxValue = Integer.MaxValue
            Dim concessions = order.AllConcessions.Concat(order.GiftStoreConcessions).ToList()
            Dim errors As New OrderErrors With {
                .NoCinemaSet = String.IsNullOrEmpty(order.CinemaId),
                .PaymentStarted = order.PaymentStarted,
                .MaxItemQuantityExceeded = concessions.GroupBy(Function(c) c.ItemId).Any(Function(g) g.Sum(Function(c) c.Quantity) > maxQuantity), .MaxItemQuantity = maxQuantity,
                .MaxItemValueExceeded = concessions.Sum(Function(c) CLng(c.Quantity) * c.PriceInCents) > maxValue, .MaxItemValueInCents = maxValue}
            If errors.NoCinemaSet OrElse errors.PaymentStarted OrElse errors.MaxItemQuantityExceeded OrElse errors.MaxItemValueExceeded Then
                Return New ValidationResult(Of OrderErrors) With {.ValidationError = errors}
            End If
            Return New ValidationResult(Of OrderErrors)()
        End Function
    End Class

    ''' <summary>The card payment form: card type, name, number, security code and expiry, all required.</summary>
    Public Class PaymentFieldConfigurationService
        Implements IPaymentFieldConfigurationService

        Public Function GetPaymentFieldsMetadata() As Web.Metadata.FieldMetadata(Of PaymentFields) Implements IPaymentFieldConfigurationService.GetPaymentFieldsMetadata
            Dim field = Function(name As String) New Web.Metadata.InputFieldMetadata With {.IsDisplayed = True, .IsRequired = True, .LabelText = Web.Language.LanguageManager.GetText("PaymentFields", name)}
            Dim metadata As New Web.Metadata.FieldMetadata(Of PaymentFields)
            metadata.Add(Function(f) f.CardType, field("CardType"))
            metadata.Add(Function(f) f.CardName, field("CardName"))
            metadata.Add(Function(f) f.CardNumber, field("CardNumber"))
            metadata.Add(Function(f) f.CardCVC, field("CardCVC"))
            metadata.Add(Function(f) f.CardExpiryDate, field("CardExpiryDate"))
            Return metadata
        End Function
    End Class

    Public Class SalesProfileService
        Implements ISalesProfileService
    End Class

    Public Class ScheduledFilmSessionService
        Implements IScheduledFilmSessionService
    End Class

    Public Class SessionAreaCategoryService
        Implements ISessionAreaCategoryService

        ''' <summary>
        ''' For each area category of the session's screen, whether its seats are allocated.
        ''' </summary>
        Public Function GetIsAllocatedByCinemaSession(session As Session) As IDictionary(Of String, Boolean) Implements ISessionAreaCategoryService.GetIsAllocatedByCinemaSession
            Dim server = StandIn.CinemaServer.Current
            Dim sessionData = server.FindSession(CInt(session.SessionId))
            Return server.GetScreen(sessionData).Areas.Select(Function(a) a.CategoryCode).Distinct().ToDictionary(Function(code) code, Function(code) sessionData.IsAllocatedSeating)
        End Function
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

        ''' <summary>
        ''' The film's other sessions at the cinema later today, grouped under the cheapest
        ''' standard ticket type they sell.
        ''' </summary>
        Public Function GetTodaysSimilarSessions(session As Session, salesChannel As String) As SimilarTicketPriceGroupedSessions Implements ISimilarSessionTicketPriceGroupingService.GetTodaysSimilarSessions
            Dim server = StandIn.CinemaServer.Current
            Dim similar = server.Sessions.Where(Function(s) s.CinemaId = session.CinemaId AndAlso s.FilmId = session.ScheduledFilmId AndAlso
                s.Id <> CInt(session.SessionId) AndAlso s.Showtime.Date = Date.Today AndAlso s.Showtime > Date.Now).ToList()
            Dim byCheapest = similar.Where(Function(s) server.GetTicketTypes(s).Any(Function(t) t.Category = "Standard")).
                GroupBy(Function(s) server.GetTicketTypes(s).Where(Function(t) t.Category = "Standard").OrderBy(Function(t) t.PriceInCents).First()).
                OrderBy(Function(g) g.Key.PriceInCents).
                Select(Function(g) g.Select(Function(s) New With {.TicketType = StandIn.ToSessionTicketType(g.Key, s), .Session = StandIn.ToSession(server, s)})).FirstOrDefault()
            Return New SimilarTicketPriceGroupedSessions With {
                .Sessions = similar.Select(Function(s) StandIn.ToSession(server, s)).ToList(),
                .CheapestTicketPriceSessionGrouping = If(byCheapest Is Nothing, Nothing, byCheapest.GroupBy(Function(x) x.TicketType, Function(x) x.Session).First())}
        End Function
    End Class

    Public Class SiteGroupService
        Implements ISiteGroupService
    End Class

    ''' <summary>
    ''' The ticket types of a session's price group, from the sales server.
    ''' </summary>
    Public Class TicketDataService
        Implements ITicketDataService

        ''' <summary>
        ''' None once the session has started; loyalty tickets only for a signed-in member.
        ''' </summary>
        Public Function GetTicketsForSession(session As Session, options As GetTicketsForSessionOptions) As IEnumerable(Of SessionTicketType) Implements ITicketDataService.GetTicketsForSession
            Dim server = StandIn.CinemaServer.Current
            Dim sessionData = server.FindSession(CInt(session.SessionId))
            If sessionData.Showtime < Date.Now Then Return New List(Of SessionTicketType)
            Dim isMember = options.LoyaltyMemberContext IsNot Nothing AndAlso options.LoyaltyMemberContext.IsAuthenticated
            Return server.GetTicketTypes(sessionData).Where(Function(t) isMember OrElse t.Category <> "Loyalty").
                Select(Function(t) StandIn.ToSessionTicketType(t, sessionData)).ToList()
        End Function

        ''' <summary>
        ''' Gives each package its child ticket types.
        ''' </summary>
        ''' <summary>The session's ticket type with this code, loyalty types included; Nothing when it has none.</summary>
        Public Function GetSingleTicketTypeForSession(ticketTypeCode As String, session As Session, includeTicketPriceFees As Boolean, salesChannel As String) As SessionTicketType Implements ITicketDataService.GetSingleTicketTypeForSession
            Dim server = StandIn.CinemaServer.Current
            Dim sessionData = server.FindSession(CInt(session.SessionId))
            Dim ticketType = server.GetTicketTypes(sessionData).FirstOrDefault(Function(t) t.Code = ticketTypeCode)
            Return If(ticketType Is Nothing, Nothing, StandIn.ToSessionTicketType(ticketType, sessionData))
        End Function

        Public Sub LoadChildTickets(cinemaId As String, priceGroupCode As String, ticketTypes As IEnumerable(Of SessionTicketType)) Implements ITicketDataService.LoadChildTickets
            Dim server = StandIn.CinemaServer.Current
            Dim groupTypes = server.PriceGroups(priceGroupCode)
            For Each ticketType In ticketTypes
                Dim data = groupTypes.First(Function(t) t.Code = ticketType.TicketTypeCode)
                ticketType.ChildTickets = data.Children.SelectMany(Function(c) Enumerable.Repeat(groupTypes.First(Function(t) t.Code = c.Key), c.Value)).
                    Select(Function(t) New SessionTicketType With {.TicketTypeCode = t.Code, .Description = t.Description, .DescriptionAlt = t.DescriptionAlt,
                        .AreaCategoryCode = t.AreaCategoryCode, .TicketCategory = ticketType.TicketCategory}).ToList()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The concession items a cinema sells with tickets.
    ''' </summary>
    Public Class TicketingProcessConcessionItemService
        Implements ITicketingProcessConcessionItemService

        Public Function CinemaHasConcessionItemsForSaleForTicketingProcess(cinema As Cinema) As Boolean Implements ITicketingProcessConcessionItemService.CinemaHasConcessionItemsForSaleForTicketingProcess
            Return StandIn.CinemaServer.Current.FindCinema(cinema.ID).HasConcessions AndAlso GetConcessionsForTicketingProcess(cinema).Any()
        End Function

        Public Function GetConcessionsForTicketingProcess(cinema As Cinema) As IEnumerable(Of ConcessionItem) Implements ITicketingProcessConcessionItemService.GetConcessionsForTicketingProcess
            Return StandIn.CinemaServer.Current.ConcessionItems.Where(Function(c) c.CinemaId = cinema.ID).Select(AddressOf StandIn.ToConcessionItem).ToList()
        End Function
    End Class

    ''' <summary>
    ''' Gift vouchers as the voucher server knows them.
    ''' </summary>
    Public Class VoucherService
        Implements IVoucherService

        ''' <summary>
        ''' Unknown barcodes and vouchers another order holds are invalid; the order may hold a
        ''' voucher once; the voucher's ticket type must be on sale for the session.
        ''' </summary>
        Public Function ValidateVoucherBarcode(voucherBarcode As String, session As Session, order As Order) As ValidationResult(Of VoucherBarcodeValidationResult) Implements IVoucherService.ValidateVoucherBarcode
            Dim server = StandIn.CinemaServer.Current
            Dim result As New VoucherBarcodeValidationResult
            If server.FindVoucher(voucherBarcode) Is Nothing OrElse server.IsVoucherHeldElsewhere(voucherBarcode, order.UserSessionId) Then
                result.IsInvalidBarcode = True
            ElseIf order.VoucherTickets.Any(Function(t) String.Equals(t.VoucherBarcode, voucherBarcode, StringComparison.OrdinalIgnoreCase)) Then
                result.BarcodeAlreadyExistsInOrder = True
            ElseIf GetVoucherTicketType(voucherBarcode, session) Is Nothing Then
                result.ComplimentaryTicketIsInvalidForSession = True
            Else
                Return New ValidationResult(Of VoucherBarcodeValidationResult)()
            End If
            Return New ValidationResult(Of VoucherBarcodeValidationResult) With {.ValidationError = result}
        End Function

        Public Function RequiresPIN(voucherBarcode As String) As Boolean Implements IVoucherService.RequiresPIN
            Return Not String.IsNullOrEmpty(StandIn.CinemaServer.Current.FindVoucher(voucherBarcode).Pin)
        End Function

        Public Function IsCorrectPIN(voucherBarcode As String, voucherPIN As String) As Boolean Implements IVoucherService.IsCorrectPIN
            Return StandIn.CinemaServer.Current.FindVoucher(voucherBarcode).Pin = voucherPIN
        End Function

        Public Function GetVoucherTicketType(voucherBarcode As String, session As Session) As SessionTicketType Implements IVoucherService.GetVoucherTicketType
            Dim server = StandIn.CinemaServer.Current
            Dim sessionData = server.FindSession(CInt(session.SessionId))
            Dim ticketType = server.GetTicketTypes(sessionData).FirstOrDefault(Function(t) t.Code = server.FindVoucher(voucherBarcode).TicketTypeCode)
            Return If(ticketType Is Nothing, Nothing, StandIn.ToSessionTicketType(ticketType, sessionData))
        End Function
    End Class

    ''' <summary>
    ''' Why an order may not be changed.
    ''' </summary>
    Public Class OrderErrors
        Public Property NoCinemaSet As Boolean
        Public Property PaymentStarted As Boolean
        Public Property CanOnlyOrderItemsForSingleCinema As Boolean
        Public Property OrderModifiedElsewhere As Boolean
        Public Property MaxItemQuantityExceeded As Boolean
        Public Property MaxItemQuantity As Integer
        Public Property MaxItemValueExceeded As Boolean
        Public Property MaxItemValueInCents As Integer
    End Class

End Namespace
