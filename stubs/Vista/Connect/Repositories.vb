' Stand-in for the maker's Vista.Connect.Repositories library (not available here): only the types and members this site uses.

Namespace Connect.Repositories

    Public Interface IAdvanceBookingRepository
    End Interface

    Public Interface IAdvanceBookingRuleExceptionRepository
    End Interface

    Public Interface IAdvanceBookingRuleRepository
    End Interface

    Public Interface IAreaCategoryRepository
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
    End Interface

    Public Interface IEntityLanguageRepository
    End Interface

    Public Interface IFilmPersonLinkRepository
    End Interface

    Public Interface IFilmRepository
    End Interface

    Public Interface IGetAllRepository(Of T)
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
    End Interface

    Public Interface IOrderConcessionRepository
    End Interface

    Public Interface IOrderDeliveryRepository
    End Interface

    Public Interface IOrderPaymentRepository
    End Interface

    Public Interface IOrderPrintStreamRepository
    End Interface

    Public Interface IOrderRepository
    End Interface

    Public Interface IOrderTicketRepository
    End Interface

    Public Interface IOrderWebPaymentDataRepository
    End Interface

    Public Interface IPersonRepository
    End Interface

    Public Interface ISalesProfileRepository
    End Interface

    Public Interface IScheduledFilmRepository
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

    Public Interface IWebRequestParameterRepository
    End Interface

End Namespace
