' Stand-in for the maker's Vista.Connect.Repositories library (not available here): only the types and members this site uses.
Imports Vista.Connect.Loyalty
Imports Vista.Loyalty.Interpreter

Namespace Connect.Repositories

    Public Interface IAdvanceBookingRepository
    End Interface

    Public Interface IAdvanceBookingRuleExceptionRepository
    End Interface

    Public Interface IAdvanceBookingRuleRepository
    End Interface

    Public Interface IAreaCategoryRepository
        Function GetByCinema(cinemaId As String) As IEnumerable(Of AreaCategory)
    End Interface

    Public Interface IAttributeRepository
    End Interface

    Public Interface IChildConcessionItemRepository
    End Interface

    Public Interface IChildTicketRepository
    End Interface

    Public Interface ICinemaEventRepository
    End Interface

    Public Interface ICinemaOperatorRepository
        Function GetByCinema(cinemaId As String) As IEnumerable(Of CinemaOperator)
    End Interface

    Public Interface IConcessionItemAlternatesRepository
    End Interface

    Public Interface IConcessionItemPackageRepository
    End Interface

    Public Interface IConcessionItemRepository
    End Interface

    Public Interface IConcessionPrintRepository
    End Interface

    Public Interface IConcessionPromotionRepository
    End Interface

    Public Interface IConfigurationRepository
        Function GetSystemSetting(Of T)(settingName As String) As T
    End Interface

    Public Interface IDeliveryMethodRepository
        Function GetAll() As IEnumerable(Of DeliveryMethod)
    End Interface

    Public Interface IEntityLanguageRepository
    End Interface

    Public Interface IFilmPersonLinkRepository
    End Interface

    Public Interface IFilmRepository
        Function GetFilmForScheduledFilm(cinemaId As String, scheduledFilmId As String) As Film
    End Interface


    Public Interface IGetSingleRepository(Of T)
    End Interface

    Public Interface IIdentifiableRepository(Of T)
    End Interface

    Public Interface ILoyaltyConfigurationRepository
    End Interface

    Public Interface ILoyaltyMemberActivationRepository
    End Interface

    Public Interface ILoyaltyMemberSessionRepository
        Sub LoadLoyaltyMemberForOrder(order As Order, loyaltyMemberContext As ILoyaltyMemberContext)
        Function GetLoyaltyMemberFromUserSessionId(loyaltyMemberContext As ILoyaltyMemberContext) As LoyaltyMember
        Function GetLoyaltyMemberFromUserSessionId(userSessionId As String, loyaltyMemberContext As ILoyaltyMemberContext) As LoyaltyMember
        Function UpdateLoyaltySessionExpiry(userSessionId As String, timeoutInSeconds As Integer) As Date?
        Sub ResetAssociatedUserSessionId(oldUserSessionId As String, newUserSessionId As String)
        Sub SetLoyaltyMemberForUserSession(userSessionId As String, member As LoyaltyMember, sessionExpiry As Date)
        Sub RemoveLoyaltyMemberFromUserSession(userSessionId As String)
    End Interface

    Public Interface IOrderConcessionRepository
        Sub LoadConcessionsForOrder(order As Order)
        Sub SaveConcessionsForSession(order As Order, sessionId As Integer)
        Sub SaveGiftStoreConcessions(order As Order)
    End Interface

    Public Interface IOrderDeliveryRepository
        Sub LoadDeliveriesForOrder(order As Order)
    End Interface

    Public Interface IOrderPaymentRepository
        Sub LoadPaymentsForOrder(order As Order)
    End Interface

    Public Interface IOrderPrintStreamRepository
        Function GetTicketVoucherPrintStreamForUserSessionId(userSessionId As String, includeVouchers As Boolean) As PrintStream
    End Interface

    Public Interface IOrderRepository
        Function GetInProgressOrder(userSessionId As String) As Order
        Function GetByUserSessionId(userSessionId As String) As Order
        Sub ReloadOrder(order As Order)
        Function GetOrderHistory(cinemaId As String, bookingNumber As Integer) As Order
    End Interface

    Public Interface IOrderTicketRepository
        Sub LoadTicketsForOrder(order As Order)
    End Interface

    Public Interface IOrderWebPaymentDataRepository
    End Interface

    Public Interface IPersonRepository
    End Interface

    Public Interface ISalesProfileRepository
    End Interface

    Public Interface IScheduledFilmRepository
        Function GetSingleScheduledFilm(cinemaId As String, scheduledFilmId As String) As ScheduledFilm
    End Interface

    Public Interface IScheduledFilmSalesProfileLinkRepository
    End Interface

    Public Interface IScheduledFilmSessionTimeRangeRepository
    End Interface

    Public Interface ISessionAreaCategoryRepository
    End Interface

    Public Interface ISessionAttributeLinkRepository
    End Interface

    Public Interface ISessionRepository
        Function GetSessionForCinema(sessionId As String, cinemaId As String) As Session
    End Interface

    Public Interface ITicketPriceFeeRepository
    End Interface

    Public Interface ITicketPromotionRepository
    End Interface

    Public Interface ITicketRepository
    End Interface

    Public Interface ITicketTypeBarcodeRepository
    End Interface

    Public Interface IWebPaymentConfigRepository
    End Interface

End Namespace
