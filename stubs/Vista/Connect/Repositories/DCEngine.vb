' Stand-in for the maker's Vista.Connect.Repositories.DCEngine library (not available here): only the types and members this site uses.
Imports Vista.Connect.Loyalty
Imports Vista.Connect.Loyalty.Preferences
Imports Vista.Connect.Repositories
Imports Vista.Connect.Services
Imports Vista.Web.Repository

Namespace Connect.Repositories.DCEngine

    Public Class AdvanceBookingRepository
        Implements IGetAllRepository(Of AdvanceBooking), IAdvanceBookingRepository
    End Class

    Public Class AdvanceBookingRuleExceptionRepository
        Implements IAdvanceBookingRuleExceptionRepository
    End Class

    Public Class AdvanceBookingRuleRepository
        Implements IAdvanceBookingRuleRepository
    End Class

    Public Class AreaCategoryRepository
        Implements IAreaCategoryRepository
    End Class

    Public Class AttributeRepository
        Implements IGetAllRepository(Of Attribute), IAttributeRepository, IReadOnlyRepository(Of Attribute)
    End Class

    Public Class ChildConcessionItemRepository
        Implements IChildConcessionItemRepository
    End Class

    Public Class ChildTicketRepository
        Implements IChildTicketRepository
    End Class

    Public Class CinemaEventRepository
        Implements IReadOnlyRepository(Of CinemaEvent), ICinemaEventRepository
    End Class

    Public Class CinemaOperatorRepository
        Implements ICinemaOperatorRepository
    End Class

    Public Class CinemaRepository
        Implements IGetAllRepository(Of Global.Vista.Connect.Cinema), IReadOnlyRepository(Of Global.Vista.Connect.Cinema)
    End Class

    Public Class ClientRepository
        Implements IIdentifiableRepository(Of Client)
    End Class

    Public Class ConcessionItemAlternatesRepository
        Implements IConcessionItemAlternatesRepository
    End Class

    Public Class ConcessionItemPackageRepository
        Implements IConcessionItemPackageRepository
    End Class

    Public Class ConcessionItemRepository
        Implements IConcessionItemRepository
    End Class

    Public Class ConcessionPrintRepository
        Implements IConcessionPrintRepository
    End Class

    Public Class ConcessionPromotionRepository
        Implements IConcessionPromotionRepository
    End Class

    ''' <summary>
    ''' Reads the system settings table of the order database.
    ''' </summary>
    Public Class ConfigurationRepository
        Implements IGetAllRepository(Of Setting), IConfigurationRepository

        Public Function GetSystemSetting(Of T)(settingName As String) As T Implements IConfigurationRepository.GetSystemSetting
            Dim value = StandIn.CinemaServer.Current.GetSetting(settingName)
            If value Is Nothing Then Return Nothing
            Return CType(Convert.ChangeType(value, GetType(T), Globalization.CultureInfo.InvariantCulture), T)
        End Function
    End Class

    Public Class DeliveryMethodRepository
        Implements IDeliveryMethodRepository
    End Class

    Public Class EntityLanguageRepository
        Implements IEntityLanguageRepository
    End Class

    Public Class FilmPersonLinkRepository
        Implements IGetAllRepository(Of FilmPersonLink), IFilmPersonLinkRepository
    End Class

    Public Class FilmRepository
        Implements IGetAllRepository(Of Film), IFilmRepository
    End Class

    Public Class LanguageRepository
        Implements IGetAllRepository(Of Language)
    End Class

    Public Class LoyaltyCinemaRepository
        Implements IGetAllRepository(Of LoyaltyCinema)
    End Class

    Public Class LoyaltyConfigurationRepository
        Implements ILoyaltyConfigurationRepository
    End Class

    Public Class LoyaltyMemberActivationRepository
        Implements ILoyaltyMemberActivationRepository
    End Class

    Public Class LoyaltyMemberSessionRepository
        Implements ILoyaltyMemberClubService, ILoyaltyMemberSessionRepository
    End Class

    Public Class MembershipProgramRepository
        Implements IGetAllRepository(Of MembershipProgram)
    End Class

    Public Class OrderConcessionRepository
        Implements IOrderConcessionRepository
    End Class

    Public Class OrderDeliveryRepository
        Implements IOrderDeliveryRepository
    End Class

    Public Class OrderPaymentRepository
        Implements IOrderPaymentRepository
    End Class

    Public Class OrderPrintStreamRepository
        Implements IOrderPrintStreamRepository
    End Class

    Public Class OrderRepository
        Implements IOrderRepository
    End Class

    Public Class OrderTicketRepository
        Implements IOrderTicketRepository
    End Class

    Public Class OrderWebPaymentDataRepository
        Implements IOrderWebPaymentDataRepository
    End Class

    Public Class PersonRepository
        Implements IGetAllRepository(Of Person), IPersonRepository
    End Class

    Public Class PreferenceRepository
        Implements IGetAllRepository(Of Preference)
    End Class

    Public Class PreferenceTypeRepository
        Implements IGetAllRepository(Of PreferenceType)
    End Class

    Public Class SalesProfileRepository
        Implements IGetAllRepository(Of SalesProfile), ISalesProfileRepository
    End Class

    Public Class ScheduledFilmRepository
        Implements IGetAllRepository(Of ScheduledFilm), IScheduledFilmRepository
    End Class

    Public Class ScheduledFilmSalesProfileLinkRepository
        Implements IGetAllRepository(Of ScheduledFilmSalesProfileLink), IScheduledFilmSalesProfileLinkRepository
    End Class

    Public Class ScheduledFilmSessionTimeRangeRepository
        Implements IScheduledFilmSessionTimeRangeRepository
    End Class

    Public Class SessionAreaCategoryRepository
        Implements IGetAllRepository(Of SessionAreaCategory), ISessionAreaCategoryRepository
    End Class

    Public Class SessionAttributeLinkRepository
        Implements IGetAllRepository(Of SessionAttributeLink), ISessionAttributeLinkRepository
    End Class

    Public Class SessionRepository
        Implements IGetAllRepository(Of Session), ISessionRepository
    End Class

    Public Class SiteGroupCinemaLinkRepository
        Implements IGetAllRepository(Of SiteGroupCinemaLink), IReadOnlyRepository(Of SiteGroupCinemaLink)
    End Class

    Public Class SiteGroupRepository
        Implements IGetAllRepository(Of SiteGroup)
    End Class

    Public Class TicketPriceFeeRepository
        Implements ITicketPriceFeeRepository
    End Class

    Public Class TicketPromotionRepository
        Implements ITicketPromotionRepository
    End Class

    Public Class TicketRepository
        Implements ITicketRepository
    End Class

    Public Class TicketTypeBarcodeRepository
        Implements ITicketTypeBarcodeRepository
    End Class

    Public Class WebPaymentConfigRepository
        Implements IWebPaymentConfigRepository
    End Class

End Namespace
