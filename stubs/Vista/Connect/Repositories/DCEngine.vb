' Stand-in for the maker's Vista.Connect.Repositories.DCEngine library (not available here): only the types and members this site uses.
Imports Vista.Loyalty.Interpreter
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

        ''' <summary>The area categories of the cinema's screens, named as their areas are.</summary>
        Public Function GetByCinema(cinemaId As String) As IEnumerable(Of AreaCategory) Implements IAreaCategoryRepository.GetByCinema
            Return StandIn.CinemaServer.Current.FindCinema(cinemaId).Screens.SelectMany(Function(s) s.Areas).GroupBy(Function(a) a.CategoryCode).
                Select(Function(g) New AreaCategory With {.ID = g.Key, .Description = New Translation With {.Primary = g.First().Name, .Alternate = g.First().NameAlt}}).ToList()
        End Function
    End Class

    Public Class AttributeRepository
        Implements IGetAllRepository(Of Attribute), IAttributeRepository, IReadOnlyRepository(Of Attribute)

        ''' <summary>The stand-in cinema has no session attributes.</summary>
        Public Function GetById(id As String) As Attribute Implements IReadOnlyRepository(Of Attribute).GetById
            Return Nothing
        End Function
    End Class

    Public Class ChildConcessionItemRepository
        Implements IChildConcessionItemRepository
    End Class

    Public Class ChildTicketRepository
        Implements IChildTicketRepository
    End Class

    Public Class CinemaEventRepository
        Implements IReadOnlyRepository(Of CinemaEvent), ICinemaEventRepository

        ''' <summary>The stand-in cinemas hold no events.</summary>
        Public Function GetById(id As String) As CinemaEvent Implements IReadOnlyRepository(Of CinemaEvent).GetById
            Return Nothing
        End Function
    End Class

    Public Class CinemaOperatorRepository
        Implements ICinemaOperatorRepository

        ''' <summary>Who runs the cinema's sessions: each stand-in cinema runs its own.</summary>
        Public Function GetByCinema(cinemaId As String) As IEnumerable(Of CinemaOperator) Implements ICinemaOperatorRepository.GetByCinema
            Dim cinema = StandIn.CinemaServer.Current.FindCinema(cinemaId)
            Return If(cinema Is Nothing, New List(Of CinemaOperator), New List(Of CinemaOperator) From {New CinemaOperator With {.OperatorCode = cinema.Id, .LongName = cinema.Name}})
        End Function
    End Class

    Public Class CinemaRepository
        Implements IGetAllRepository(Of Global.Vista.Connect.Cinema), IReadOnlyRepository(Of Global.Vista.Connect.Cinema)

        ''' <summary>The cinema, or Nothing for an unknown id.</summary>
        Public Function GetById(id As String) As Cinema Implements IReadOnlyRepository(Of Global.Vista.Connect.Cinema).GetById
            Dim cinema = StandIn.CinemaServer.Current.FindCinema(id)
            Return If(cinema Is Nothing, Nothing, StandIn.ToCinema(cinema))
        End Function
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

        ''' <summary>The ways the cinemas deliver gift-store items.</summary>
        Public Function GetAll() As IEnumerable(Of DeliveryMethod) Implements IDeliveryMethodRepository.GetAll
            Return StandIn.CinemaServer.Current.DeliveryMethods.Select(Function(m) New DeliveryMethod With {.Code = m.Code, .IsElectronic = m.IsElectronic,
                .Name = New Translation With {.Primary = m.Description, .Alternate = m.DescriptionAlt}}).ToList()
        End Function
    End Class

    Public Class EntityLanguageRepository
        Implements IEntityLanguageRepository
    End Class

    Public Class FilmPersonLinkRepository
        Implements IGetAllRepository(Of FilmPersonLink), IFilmPersonLinkRepository
    End Class

    Public Class FilmRepository
        Implements IGetAllRepository(Of Film), IFilmRepository

        ''' <summary>The stand-in's films carry no Twitter tag.</summary>
        Public Function GetFilmForScheduledFilm(cinemaId As String, scheduledFilmId As String) As Film Implements IFilmRepository.GetFilmForScheduledFilm
            Return If(StandIn.CinemaServer.Current.FindFilm(scheduledFilmId) Is Nothing, Nothing, New Film)
        End Function
    End Class

    Public Class LanguageRepository
        Implements IGetAllRepository(Of Language), IListingRepository(Of Language)

        Public Function GetAll() As IEnumerable(Of Language) Implements IListingRepository(Of Language).GetAll
            Return StandIn.CinemaServer.Current.Languages
        End Function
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

    ''' <summary>
    ''' Which loyalty member is signed in on which user session.
    ''' </summary>
    Public Class LoyaltyMemberSessionRepository
        Implements ILoyaltyMemberClubService, ILoyaltyMemberSessionRepository

        ''' <summary>The order gets the member signed in on its user session; an anonymous visitor's order has none.</summary>
        Public Sub LoadLoyaltyMemberForOrder(order As Order, loyaltyMemberContext As ILoyaltyMemberContext) Implements ILoyaltyMemberSessionRepository.LoadLoyaltyMemberForOrder
            order.LoyaltyMember = If(loyaltyMemberContext.IsAuthenticated, GetLoyaltyMemberFromUserSessionId(order.UserSessionId, loyaltyMemberContext), Nothing)
        End Sub

        Public Function GetLoyaltyMemberFromUserSessionId(loyaltyMemberContext As ILoyaltyMemberContext) As LoyaltyMember Implements ILoyaltyMemberSessionRepository.GetLoyaltyMemberFromUserSessionId
            Return If(loyaltyMemberContext.IsAuthenticated, GetLoyaltyMemberFromUserSessionId(loyaltyMemberContext.UserSessionId, loyaltyMemberContext), Nothing)
        End Function

        ''' <summary>The member signed in on the user session, while their loyalty session lasts; Nothing without one.</summary>
        Public Function GetLoyaltyMemberFromUserSessionId(userSessionId As String, loyaltyMemberContext As ILoyaltyMemberContext) As LoyaltyMember Implements ILoyaltyMemberSessionRepository.GetLoyaltyMemberFromUserSessionId
            Dim server = StandIn.CinemaServer.Current
            Return server.ToLoyaltyMember(server.GetSessionMember(userSessionId))
        End Function

        ''' <summary>Extends the member's loyalty session by the timeout; the new end, or Nothing when no member is signed in.</summary>
        Public Function UpdateLoyaltySessionExpiry(userSessionId As String, timeoutInSeconds As Integer) As Date? Implements ILoyaltyMemberSessionRepository.UpdateLoyaltySessionExpiry
            Dim member = StandIn.CinemaServer.Current.GetSessionMember(userSessionId)
            If member Is Nothing Then Return Nothing
            Dim expiry = Date.Now.AddSeconds(timeoutInSeconds)
            StandIn.CinemaServer.Current.SetSessionMember(userSessionId, member.Id, expiry)
            Return expiry
        End Function

        ''' <summary>The member signed in on the old user session moves to the new one.</summary>
        Public Sub ResetAssociatedUserSessionId(oldUserSessionId As String, newUserSessionId As String) Implements ILoyaltyMemberSessionRepository.ResetAssociatedUserSessionId
            Dim member = StandIn.CinemaServer.Current.GetSessionMember(oldUserSessionId)
            If member Is Nothing Then Return
            StandIn.CinemaServer.Current.SetSessionMember(newUserSessionId, member.Id, Date.Now.AddSeconds(CInt(StandIn.CinemaServer.Current.GetSetting("LoyaltySessionTimeout"))))
            StandIn.CinemaServer.Current.SetSessionMember(oldUserSessionId, Nothing, Date.Now)
        End Sub

        Public Sub SetLoyaltyMemberForUserSession(userSessionId As String, member As LoyaltyMember, sessionExpiry As Date) Implements ILoyaltyMemberSessionRepository.SetLoyaltyMemberForUserSession
            StandIn.CinemaServer.Current.SetSessionMember(userSessionId, member.MemberId, sessionExpiry)
        End Sub

        Public Sub RemoveLoyaltyMemberFromUserSession(userSessionId As String) Implements ILoyaltyMemberSessionRepository.RemoveLoyaltyMemberFromUserSession
            StandIn.CinemaServer.Current.SetSessionMember(userSessionId, Nothing, Date.Now)
        End Sub
    End Class

    Public Class MembershipProgramRepository
        Implements IGetAllRepository(Of MembershipProgram)
    End Class

    Public Class OrderConcessionRepository
        Implements IOrderConcessionRepository

        ''' <summary>Gives each of the order's sessions its concessions.</summary>
        Public Sub LoadConcessionsForOrder(order As Order) Implements IOrderConcessionRepository.LoadConcessionsForOrder
            Dim record = StandIn.FindRecord(order)
            For Each orderSession In order.Sessions
                Dim sessionRecord = If(record Is Nothing, Nothing, record.Sessions.FirstOrDefault(Function(s) s.SessionId = orderSession.Id))
                orderSession.Concessions = If(sessionRecord Is Nothing, New List(Of Concession), sessionRecord.Concessions.Select(AddressOf StandIn.ToConcession).ToList())
            Next
            order.GiftStoreConcessions = If(record Is Nothing, New List(Of GiftStoreConcession), record.GiftStoreConcessions.Select(AddressOf StandIn.ToGiftStoreConcession).ToList())
        End Sub

        ''' <summary>
        ''' Stores the order's gift-store items and the deliveries they go with, in place of the stored
        ''' ones; a new order is created at its gift store. The order takes its new version and total.
        ''' </summary>
        Public Sub SaveGiftStoreConcessions(order As Order) Implements IOrderConcessionRepository.SaveGiftStoreConcessions
            Dim server = StandIn.CinemaServer.Current
            Dim record = If(server.GetOrder(order.UserSessionId), New StandIn.OrderRecord With {.UserSessionId = order.UserSessionId})
            record.CinemaId = order.CinemaId
            ' The gift store books the items as the sales server books tickets, under a booking number.
            If Not record.BookingNumber.HasValue Then record.BookingNumber = server.NextBookingNumber()
            record.GiftStoreConcessions = order.GiftStoreConcessions.Select(Function(c) New StandIn.ConcessionRecord With {.ItemId = c.ItemId, .Quantity = c.Quantity,
                .PriceInCents = c.PriceInCents, .Description = c.Description, .DescriptionAlt = c.DescriptionAlt, .DeliveryCode = c.DeliveryCode, .IsGift = c.IsGift,
                .IsElectronic = c.IsElectronicallyDelivered}).ToList()
            record.Deliveries = order.Deliveries.Where(Function(d) order.GiftStoreConcessions.Any(Function(c) c.DeliveryCode = d.Code)).Select(AddressOf StandIn.ToDeliveryRecord).ToList()
            server.SaveOrder(record)
            order.LastUpdatedTime = record.LastUpdated
            order.TotalPrice = StandIn.OrderTotalInCents(record)
            order.IsOnlineShopOrder = True
        End Sub

        ''' <summary>
        ''' Stores the session's concessions as the order holds them now, in place of the stored ones.
        ''' </summary>
        Public Sub SaveConcessionsForSession(order As Order, sessionId As Integer) Implements IOrderConcessionRepository.SaveConcessionsForSession
            Dim server = StandIn.CinemaServer.Current
            Dim record = server.GetOrder(order.UserSessionId)
            Dim sessionRecord = record.Sessions.First(Function(s) s.SessionId = sessionId)
            sessionRecord.Concessions = order.Sessions.First(Function(s) s.Id = sessionId).Concessions.Select(Function(c) StandIn.ToConcessionRecord(c, sessionId)).ToList()
            server.SaveOrder(record)
        End Sub
    End Class

    Public Class OrderDeliveryRepository
        Implements IOrderDeliveryRepository

        Public Sub LoadDeliveriesForOrder(order As Order) Implements IOrderDeliveryRepository.LoadDeliveriesForOrder
            Dim record = StandIn.FindRecord(order)
            order.Deliveries = If(record Is Nothing, New List(Of OrderDelivery), record.Deliveries.Select(Function(d) New OrderDelivery With {.Code = d.Code,
                .DeliveryAddress = New OrderDeliveryAddress With {.Name = d.Name, .Email = d.Email, .Address1 = d.Address1, .Address2 = d.Address2, .Town = d.Town, .Postcode = d.Postcode, .Country = d.Country}, .BillingAddress = New OrderDeliveryAddress With {.Name = d.SenderName}, .GiftMessage = d.GiftMessage}).ToList())
        End Sub
    End Class

    Public Class OrderPaymentRepository
        Implements IOrderPaymentRepository

        Public Sub LoadPaymentsForOrder(order As Order) Implements IOrderPaymentRepository.LoadPaymentsForOrder
            Dim record = StandIn.FindRecord(order)
            order.Payments = If(record Is Nothing, New List(Of OrderPayment), record.Payments.Select(Function(p) New OrderPayment With {
                .AmountInCents = p.AmountInCents, .CardType = p.CardType, .MaskedCardNumber = p.MaskedCardNumber}).ToList())
        End Sub
    End Class

    Public Class OrderPrintStreamRepository
        Implements IOrderPrintStreamRepository

        ''' <summary>The print stream of the user session's last booking, with its concession vouchers when asked; Nothing without one.</summary>
        Public Function GetTicketVoucherPrintStreamForUserSessionId(userSessionId As String, includeVouchers As Boolean) As PrintStream Implements IOrderPrintStreamRepository.GetTicketVoucherPrintStreamForUserSessionId
            Dim record = StandIn.CinemaServer.Current.GetCompletedOrder(userSessionId)
            Return If(record Is Nothing, Nothing, New PrintStream With {.Text = StandIn.CinemaServer.Current.GetPrintStream(record, includeVouchers)})
        End Function
    End Class

    ''' <summary>
    ''' Orders as the order database holds them, by user session id.
    ''' </summary>
    Public Class OrderRepository
        Implements IOrderRepository

        Public Sub New()
        End Sub

        Public Sub New(engine As Data.DCEngine)
        End Sub

        ''' <summary>The user session's order unless it has been paid for.</summary>
        Public Function GetInProgressOrder(userSessionId As String) As Order Implements IOrderRepository.GetInProgressOrder
            Dim record = StandIn.CinemaServer.Current.GetOrder(userSessionId)
            If record Is Nothing OrElse record.IsCompleted Then Return Nothing
            Dim order As New Order
            StandIn.CopyToOrder(StandIn.CinemaServer.Current, record, order)
            Return order
        End Function

        Public Function GetByUserSessionId(userSessionId As String) As Order Implements IOrderRepository.GetByUserSessionId
            Dim record = StandIn.CinemaServer.Current.GetOrder(userSessionId)
            If record Is Nothing Then Return Nothing
            Dim order As New Order
            StandIn.CopyToOrder(StandIn.CinemaServer.Current, record, order)
            Return order
        End Function

        ''' <summary>The completed order with the booking number; its tickets are loaded apart.</summary>
        Public Function GetOrderHistory(cinemaId As String, bookingNumber As Integer) As Order Implements IOrderRepository.GetOrderHistory
            Dim record = StandIn.CinemaServer.Current.GetOrderHistory(cinemaId, bookingNumber)
            If record Is Nothing Then Throw New Exceptions.NoRowFoundException(String.Format("No booking {0} at cinema {1}.", bookingNumber, cinemaId))
            Dim order As New Order
            StandIn.CopyToOrder(StandIn.CinemaServer.Current, record, order)
            Return order
        End Function

        ''' <summary>
        ''' Reads the order again into the same object; its tickets are loaded apart.
        ''' </summary>
        Public Sub ReloadOrder(order As Order) Implements IOrderRepository.ReloadOrder
            Dim record = StandIn.FindRecord(order)
            If record IsNot Nothing Then StandIn.CopyToOrder(StandIn.CinemaServer.Current, record, order)
        End Sub
    End Class

    Public Class OrderTicketRepository
        Implements IOrderTicketRepository

        Public Sub New()
        End Sub

        Public Sub New(engine As Data.DCEngine)
        End Sub

        ''' <summary>Gives each of the order's sessions its tickets.</summary>
        Public Sub LoadTicketsForOrder(order As Order) Implements IOrderTicketRepository.LoadTicketsForOrder
            Dim record = StandIn.FindRecord(order)
            For Each orderSession In order.Sessions
                Dim sessionRecord = If(record Is Nothing, Nothing, record.Sessions.FirstOrDefault(Function(s) s.SessionId = orderSession.Id))
                orderSession.Tickets = If(sessionRecord Is Nothing, New List(Of Ticket), sessionRecord.Tickets.Select(AddressOf StandIn.ToTicket).ToList())
            Next
        End Sub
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

        Public Function GetSingleScheduledFilm(cinemaId As String, scheduledFilmId As String) As ScheduledFilm Implements IScheduledFilmRepository.GetSingleScheduledFilm
            Dim film = StandIn.CinemaServer.Current.FindFilm(scheduledFilmId)
            Return If(film Is Nothing, Nothing, StandIn.ToScheduledFilm(film))
        End Function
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

        ''' <summary>
        ''' The cinema's session; NoRowFoundException when the cinema has no session with that id.
        ''' </summary>
        Public Function GetSessionForCinema(sessionId As String, cinemaId As String) As Session Implements ISessionRepository.GetSessionForCinema
            Dim server = StandIn.CinemaServer.Current
            Dim id As Integer
            Dim session = If(Integer.TryParse(sessionId, id), server.FindSession(id), Nothing)
            If session Is Nothing OrElse session.CinemaId <> cinemaId Then
                Throw New Exceptions.NoRowFoundException(String.Format("No session {0} at cinema {1}.", sessionId, cinemaId))
            End If
            Return StandIn.ToSession(server, session)
        End Function
    End Class

    Public Class SiteGroupCinemaLinkRepository
        Implements IGetAllRepository(Of SiteGroupCinemaLink), IReadOnlyRepository(Of SiteGroupCinemaLink), IListingRepository(Of SiteGroupCinemaLink)

        Public Function GetAll() As IEnumerable(Of SiteGroupCinemaLink) Implements IListingRepository(Of SiteGroupCinemaLink).GetAll
            Return StandIn.CinemaServer.Current.SiteGroups.SelectMany(Function(g) g.CinemaIds.Select(Function(c) New SiteGroupCinemaLink With {.SiteGroupId = g.Id, .CinemaId = c}))
        End Function

        ''' <summary>The link named "site group id|cinema id"; Nothing when the site group holds no such cinema.</summary>
        Public Function GetById(id As String) As SiteGroupCinemaLink Implements IReadOnlyRepository(Of SiteGroupCinemaLink).GetById
            Return GetAll().FirstOrDefault(Function(l) l.SiteGroupId & "|" & l.CinemaId = id)
        End Function
    End Class

    Public Class SiteGroupRepository
        Implements IGetAllRepository(Of SiteGroup), IListingRepository(Of SiteGroup)

        Public Function GetAll() As IEnumerable(Of SiteGroup) Implements IListingRepository(Of SiteGroup).GetAll
            Return StandIn.CinemaServer.Current.SiteGroups.Select(Function(g) New SiteGroup With {.ID = g.Id, .Name = g.Name})
        End Function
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
