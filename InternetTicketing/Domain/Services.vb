Imports Vista.Connect
Imports Vista.Connect.Repositories
Imports Vista.Loyalty.Interpreter
Imports Vista.Connect.Services

Namespace Domain.Services

    ''' <summary>
    ''' InternetTicketingConfigurationService below answers every member. LoyaltyTimeoutInSeconds
    ''' and LoyaltyDefaultClubId come from the configuration repository, and every other member
    ''' comes from appSettings. Each getter asks again on every access, because the class stores no
    ''' values itself.
    ''' </summary>
    Public Interface IInternetTicketingConfigurationService
        ReadOnly Property OrderTimeLimitInSeconds As Integer
        ReadOnly Property LoyaltyTimeoutInSeconds As Integer
        ReadOnly Property EnableManualSeatSelection As Boolean
        ReadOnly Property ForceSeatSelection As Boolean
        ReadOnly Property EnableSeatFirstOrdering As Boolean
        ReadOnly Property AllowMultiSessionOrders As Boolean
        ''' <summary>
        ''' The implementation falls back to 10 when the appSetting is missing or is not a whole
        ''' number.
        ''' </summary>
        ReadOnly Property MaxTicketsPerOrder As Integer
        ReadOnly Property MaxConcessionItemQuantity As Integer
        ReadOnly Property AllowOnlineVoucherRedemption As Boolean
        ReadOnly Property AllowPromotionCodes As Boolean
        ReadOnly Property RequireLoginForTicketPurchase As Boolean
        ReadOnly Property ClientClass As String
        ''' <summary>
        ''' The implementation returns the same value as ClientClass, so changing the ClientClass
        ''' appSetting changes both.
        ''' </summary>
        ReadOnly Property SalesChannel As String
        ReadOnly Property ThirdPartySignInUri As String
        ReadOnly Property ThirdPartySignOutUri As String
        ReadOnly Property ClientId As String
        ReadOnly Property ShowSessionDetailsOnSeatSelection As Boolean
        ReadOnly Property OnlyDisplayAreasWithTickets As Boolean
        ReadOnly Property DisplayPlaceholderSeats As Boolean
        ReadOnly Property ShowHouseSeats As Boolean
        ReadOnly Property IncludeSeatName As Boolean
        ReadOnly Property IncludeRowDescription As Boolean
        ReadOnly Property ImageSizes As String
        ReadOnly Property AllowSeatGapBetweenChosenSeats As Boolean
        ReadOnly Property AllowSeatGapBetweenChosenSeatsAndEndOfRow As Boolean
        ReadOnly Property AllowSeatGapBetweenSoldAndChosenSeats As Boolean
        ReadOnly Property AllowPartSeatSelectionForUnusedSofas As Boolean
        ReadOnly Property AllowPartSeatSelectionForUsedSofas As Boolean
        ReadOnly Property DisplayPayWithPointsPage As Boolean
        ReadOnly Property LoyaltyShowConcessionsToNonMembers As Boolean
        ReadOnly Property DisplayCinemaInCart As Boolean
        ReadOnly Property RestrictLoyaltyToDefaultClub As Boolean
        ''' <summary>
        ''' The implementation reads this from the configuration repository rather than appSettings,
        ''' and returns "" in place of Nothing.
        ''' </summary>
        ReadOnly Property LoyaltyDefaultClubId As String
        ReadOnly Property SendSMSDuringPayment As Boolean
        ReadOnly Property AppId As String
        ReadOnly Property EnableLoyaltyRewardShop As Boolean
        ReadOnly Property LoyaltyRewardShopExpiryVisibilityThreshold As Integer
        ReadOnly Property LoyaltyRewardShopRemainingVisibilityThreshold As Integer
    End Interface

    ''' <summary>
    ''' When IsAdminAccess returns True, SalesAvailabilityService reports Open before it checks the
    ''' site or cinema settings.
    ''' </summary>
    Public Interface ISalesAvailabilitySecurityOverrideService
        Function IsAdminAccess() As Boolean
    End Interface

    ''' <summary>
    ''' SessionLoyaltyMemberCache implements this. It returns Nothing when no member is tied to the
    ''' visitor's user session.
    ''' </summary>
    Public Interface ILoyaltyMemberCacheService
        Function GetCurrentLoyaltyMember() As Caching.LoyaltyMember
    End Interface

    Public Interface ILoyaltyMemberUserSessionCacheService
    End Interface

    Public Interface IUserSessionStateService
    End Interface

    ''' <summary>
    ''' The ticketing site's own settings, from the appSettings of the same names ("Y" for on).
    ''' </summary>
    Public Class InternetTicketingConfigurationService
        Implements IClientApplicationConfigurationService, IInternetTicketingConfigurationService, IClientApplicationIdentifiers

        ''' <summary>
        ''' Only LoyaltyDefaultClubId and LoyaltyTimeoutInSeconds use the repository. All other
        ''' settings go through the Shared helpers below, which never touch it.
        ''' </summary>
        Private ReadOnly _configurationRepository As IConfigurationRepository

        Public Sub New(configurationRepository As IConfigurationRepository)
            _configurationRepository = configurationRepository
        End Sub

        ''' <summary>
        ''' A missing key comes back from AppSettings as Nothing and is turned into "". This lets
        ''' IsOn compare, Number parse and LoyaltyCinemasToHide split without a null check. A key
        ''' that is present but empty also gives "".
        ''' </summary>
        Private Shared Function Setting(name As String) As String
            Return If(ConfigurationManager.AppSettings(name), "")
        End Function

        ''' <summary>
        ''' Only the exact value "Y" switches a flag on. A missing key, "", "Yes" and "true" all
        ''' leave it off.
        ''' </summary>
        Private Shared Function IsOn(name As String) As Boolean
            Return Setting(name) = "Y"
        End Function

        Public ReadOnly Property DisplayCinemaInCart As Boolean Implements IInternetTicketingConfigurationService.DisplayCinemaInCart
            Get
                Return IsOn("DisplayCinemaInCart")
            End Get
        End Property

        Public ReadOnly Property RestrictLoyaltyToDefaultClub As Boolean Implements IInternetTicketingConfigurationService.RestrictLoyaltyToDefaultClub
            Get
                Return IsOn("RestrictLoyaltyToDefaultClub")
            End Get
        End Property

        Public ReadOnly Property LoyaltyDefaultClubId As String Implements IInternetTicketingConfigurationService.LoyaltyDefaultClubId
            Get
                ' This is a system setting from the configuration repository, not an appSetting.
                ' When the repository gives Nothing, callers get "" instead.
                Return If(_configurationRepository.GetSystemSetting(Of String)("LoyaltyDefaultClubID"), "")
            End Get
        End Property

        Public ReadOnly Property SendSMSDuringPayment As Boolean Implements IInternetTicketingConfigurationService.SendSMSDuringPayment
            Get
                Return IsOn("SendSMSDuringPayment")
            End Get
        End Property

        ''' <summary>The site's application id in the order database: appSetting DatabaseAppId.</summary>
        Public ReadOnly Property AppId As String Implements IInternetTicketingConfigurationService.AppId
            Get
                Return Setting("DatabaseAppId")
            End Get
        End Property

        ''' <summary>
        ''' Integer.TryParse decides between the setting and the fallback. For example, "1200" gives
        ''' 1200, while "" (missing), "15m", "1,200" and values outside the Int32 range give
        ''' defaultValue. A parsed value is returned unchecked, so "0" or "-5" comes back as it is.
        ''' </summary>
        Private Shared Function Number(name As String, defaultValue As Integer) As Integer
            Dim value As Integer
            Return If(Integer.TryParse(Setting(name), value), value, defaultValue)
        End Function

        Public ReadOnly Property EnableLoyaltyRewardShop As Boolean Implements IInternetTicketingConfigurationService.EnableLoyaltyRewardShop
            Get
                Return IsOn("EnableLoyaltyRewardShop")
            End Get
        End Property

        ''' <summary>A reward's last day is shown when it is fewer days away than this (appSetting of the same name; 0: never).</summary>
        Public ReadOnly Property LoyaltyRewardShopExpiryVisibilityThreshold As Integer Implements IInternetTicketingConfigurationService.LoyaltyRewardShopExpiryVisibilityThreshold
            Get
                ' A missing or non-numeric setting gives 0.
                Return Number("LoyaltyRewardShopExpiryVisibilityThreshold", 0)
            End Get
        End Property

        ''' <summary>How many of a reward are left is shown from this many down (appSetting of the same name).</summary>
        Public ReadOnly Property LoyaltyRewardShopRemainingVisibilityThreshold As Integer Implements IInternetTicketingConfigurationService.LoyaltyRewardShopRemainingVisibilityThreshold
            Get
                ' A missing or non-numeric setting falls back to 0, the same as the expiry
                ' threshold.
                Return Number("LoyaltyRewardShopRemainingVisibilityThreshold", 0)
            End Get
        End Property

        ''' <summary>The loyalty cinemas not offered for collecting rewards: appSetting LoyaltyCinemasToHide, ids separated by commas.</summary>
        Public ReadOnly Property LoyaltyCinemasToHide As IEnumerable(Of String) Implements IClientApplicationConfigurationService.LoyaltyCinemasToHide
            Get
                ' Empty pieces are dropped and the others are not trimmed. For example, "12,,34,"
                ' gives "12" and "34", and "12, 34" gives "12" and " 34". A missing setting gives
                ' an empty sequence.
                Return Setting("LoyaltyCinemasToHide").Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            End Get
        End Property

        ''' <summary>
        ''' How long an order may stay unpaid: appSetting OrderTimeLimitInSeconds, 15 minutes when it is missing.
        ''' </summary>
        Public ReadOnly Property OrderTimeLimitInSeconds As Integer Implements IInternetTicketingConfigurationService.OrderTimeLimitInSeconds, IClientApplicationConfigurationService.OrderTimeLimitInSeconds
            Get
                ' 900 seconds is the 15 minutes the summary mentions. It is used both when the
                ' setting is missing and when it is not a whole number. One property serves both
                ' interfaces.
                Return Number("OrderTimeLimitInSeconds", 900)
            End Get
        End Property

        ''' <summary>
        ''' How long a member stays signed in: the order database's LoyaltySessionTimeout.
        ''' </summary>
        Public ReadOnly Property LoyaltyTimeoutInSeconds As Integer Implements IInternetTicketingConfigurationService.LoyaltyTimeoutInSeconds
            Get
                ' Each access asks the repository again. ValidateCredentials, SignIn and
                ' RefreshLocalUser all add this many seconds to Date.Now to set a member's session
                ' expiry.
                Return _configurationRepository.GetSystemSetting(Of Integer)("LoyaltySessionTimeout")
            End Get
        End Property

        ''' <summary>
        ''' One getter serves both the site's interface and IClientApplicationConfigurationService,
        ''' so the two always agree.
        ''' </summary>
        Public ReadOnly Property EnableManualSeatSelection As Boolean Implements IInternetTicketingConfigurationService.EnableManualSeatSelection, IClientApplicationConfigurationService.EnableManualSeatSelection
            Get
                Return IsOn("EnableManualSeatSelection")
            End Get
        End Property

        Public ReadOnly Property ForceSeatSelection As Boolean Implements IInternetTicketingConfigurationService.ForceSeatSelection
            Get
                Return IsOn("ForceSeatSelection")
            End Get
        End Property

        ''' <summary>
        ''' Like EnableManualSeatSelection, this one property answers both configuration interfaces.
        ''' </summary>
        Public ReadOnly Property EnableSeatFirstOrdering As Boolean Implements IInternetTicketingConfigurationService.EnableSeatFirstOrdering, IClientApplicationConfigurationService.EnableSeatFirstOrdering
            Get
                Return IsOn("EnableSeatFirstOrdering")
            End Get
        End Property

        Public ReadOnly Property AllowMultiSessionOrders As Boolean Implements IInternetTicketingConfigurationService.AllowMultiSessionOrders
            Get
                Return IsOn("AllowMultiSessionOrders")
            End Get
        End Property

        ''' <summary>
        ''' The most tickets one order may hold: appSetting MaxTicketsPerOrder, 10 when it is missing.
        ''' </summary>
        Public ReadOnly Property MaxTicketsPerOrder As Integer Implements IInternetTicketingConfigurationService.MaxTicketsPerOrder
            Get
                ' The fallback of 10 also applies when the setting is not a whole number. A
                ' setting of "0" is returned as 0.
                Return Number("MaxTicketsPerOrder", 10)
            End Get
        End Property

        ''' <summary>The most of one concession item an order may hold: appSetting MaxConcessionItemQuantity, no limit when it is missing.</summary>
        Public ReadOnly Property MaxConcessionItemQuantity As Integer Implements IInternetTicketingConfigurationService.MaxConcessionItemQuantity
            Get
                ' Integer.MaxValue is the fallback, so an order is never capped when the setting
                ' is missing or unparsable.
                Return Number("MaxConcessionItemQuantity", Integer.MaxValue)
            End Get
        End Property

        Public ReadOnly Property AllowOnlineVoucherRedemption As Boolean Implements IInternetTicketingConfigurationService.AllowOnlineVoucherRedemption
            Get
                Return IsOn("AllowOnlineVoucherRedemption")
            End Get
        End Property

        Public ReadOnly Property AllowPromotionCodes As Boolean Implements IInternetTicketingConfigurationService.AllowPromotionCodes
            Get
                Return IsOn("AllowPromotionCodes")
            End Get
        End Property

        Public ReadOnly Property RequireLoginForTicketPurchase As Boolean Implements IInternetTicketingConfigurationService.RequireLoginForTicketPurchase
            Get
                Return IsOn("RequireLoginForTicketPurchase")
            End Get
        End Property

        ''' <summary>
        ''' The appSetting key is spelt "ClientID". The property is shared with
        ''' IClientApplicationConfigurationService.
        ''' </summary>
        Public ReadOnly Property ClientId As String Implements IClientApplicationConfigurationService.ClientId, IInternetTicketingConfigurationService.ClientId
            Get
                Return Setting("ClientID")
            End Get
        End Property

        Public ReadOnly Property WorkstationName As String Implements IClientApplicationConfigurationService.WorkstationName
            Get
                Return Setting("WorkstationName")
            End Get
        End Property

        ''' <summary>
        ''' This single value is the client class for all three interfaces, and SalesChannel below
        ''' returns it too.
        ''' </summary>
        Public ReadOnly Property ClientClass As String Implements IInternetTicketingConfigurationService.ClientClass, IClientApplicationConfigurationService.ClientClass, IClientApplicationIdentifiers.ClientClass
            Get
                Return Setting("ClientClass")
            End Get
        End Property

        ''' <summary>The sales channel is the client class the site sells as.</summary>
        Public ReadOnly Property SalesChannel As String Implements IInternetTicketingConfigurationService.SalesChannel
            Get
                ' Calls the ClientClass getter, so it reads the ClientClass appSetting; no
                ' SalesChannel appSetting is consulted.
                Return ClientClass
            End Get
        End Property

        Public ReadOnly Property ThirdPartySignInUri As String Implements IInternetTicketingConfigurationService.ThirdPartySignInUri
            Get
                Return Setting("ThirdPartySignInUri")
            End Get
        End Property

        Public ReadOnly Property ThirdPartySignOutUri As String Implements IInternetTicketingConfigurationService.ThirdPartySignOutUri
            Get
                Return Setting("ThirdPartySignOutUri")
            End Get
        End Property

        Public ReadOnly Property ShowSessionDetailsOnSeatSelection As Boolean Implements IInternetTicketingConfigurationService.ShowSessionDetailsOnSeatSelection
            Get
                Return IsOn("ShowSessionDetailsOnSeatSelection")
            End Get
        End Property

        Public ReadOnly Property OnlyDisplayAreasWithTickets As Boolean Implements IInternetTicketingConfigurationService.OnlyDisplayAreasWithTickets
            Get
                Return IsOn("OnlyDisplayAreasWithTickets")
            End Get
        End Property

        Public ReadOnly Property DisplayPlaceholderSeats As Boolean Implements IInternetTicketingConfigurationService.DisplayPlaceholderSeats
            Get
                Return IsOn("DisplayPlaceholderSeats")
            End Get
        End Property

        Public ReadOnly Property ShowHouseSeats As Boolean Implements IInternetTicketingConfigurationService.ShowHouseSeats
            Get
                Return IsOn("ShowHouseSeats")
            End Get
        End Property

        Public ReadOnly Property IncludeSeatName As Boolean Implements IInternetTicketingConfigurationService.IncludeSeatName
            Get
                Return IsOn("IncludeSeatName")
            End Get
        End Property

        Public ReadOnly Property IncludeRowDescription As Boolean Implements IInternetTicketingConfigurationService.IncludeRowDescription
            Get
                Return IsOn("IncludeRowDescription")
            End Get
        End Property

        Public ReadOnly Property AllowSeatGapBetweenChosenSeats As Boolean Implements IInternetTicketingConfigurationService.AllowSeatGapBetweenChosenSeats
            Get
                Return IsOn("AllowSeatGapBetweenChosenSeats")
            End Get
        End Property

        Public ReadOnly Property AllowSeatGapBetweenChosenSeatsAndEndOfRow As Boolean Implements IInternetTicketingConfigurationService.AllowSeatGapBetweenChosenSeatsAndEndOfRow
            Get
                Return IsOn("AllowSeatGapBetweenChosenSeatsAndEndOfRow")
            End Get
        End Property

        Public ReadOnly Property AllowSeatGapBetweenSoldAndChosenSeats As Boolean Implements IInternetTicketingConfigurationService.AllowSeatGapBetweenSoldAndChosenSeats
            Get
                Return IsOn("AllowSeatGapBetweenSoldAndChosenSeats")
            End Get
        End Property

        Public ReadOnly Property AllowPartSeatSelectionForUnusedSofas As Boolean Implements IInternetTicketingConfigurationService.AllowPartSeatSelectionForUnusedSofas
            Get
                Return IsOn("AllowPartSeatSelectionForUnusedSofas")
            End Get
        End Property

        Public ReadOnly Property AllowPartSeatSelectionForUsedSofas As Boolean Implements IInternetTicketingConfigurationService.AllowPartSeatSelectionForUsedSofas
            Get
                Return IsOn("AllowPartSeatSelectionForUsedSofas")
            End Get
        End Property

        Public ReadOnly Property DisplayPayWithPointsPage As Boolean Implements IInternetTicketingConfigurationService.DisplayPayWithPointsPage
            Get
                Return IsOn("DisplayPayWithPointsPage")
            End Get
        End Property

        Public ReadOnly Property LoyaltyShowConcessionsToNonMembers As Boolean Implements IInternetTicketingConfigurationService.LoyaltyShowConcessionsToNonMembers
            Get
                Return IsOn("LoyaltyShowConcessionsToNonMembers")
            End Get
        End Property

        ''' <summary>The seat image sizes the map offers, as "20|25|30".</summary>
        Public ReadOnly Property ImageSizes As String Implements IInternetTicketingConfigurationService.ImageSizes
            Get
                ' The string is returned unsplit, and a missing setting gives "".
                Return Setting("ImageSizes")
            End Get
        End Property
    End Class

    Public Interface ISalesAvailabilityService
        Function GetSalesAvailablityStatus(cinema As Cinema) As SalesAvailabilityStatus
    End Interface

    ''' <summary>
    ''' Open means the cinema can sell. ClosedWebSite comes from the OnlineSalesClosed appSetting.
    ''' ClosedBackendSystem comes from the cinema's own IsOnlineSalesAvailable being False.
    ''' </summary>
    Public Enum SalesAvailabilityStatus
        Open
        ClosedBackendSystem
        ClosedWebSite
    End Enum

    ''' <summary>
    ''' Whether a cinema sells online now: the site may be closed (appSetting OnlineSalesClosed = "Y")
    ''' or the cinema's sales server may be; an admin visit is let through either way.
    ''' </summary>
    Public Class SalesAvailabilityService
        Implements ISalesAvailabilityService

        ''' <summary>
        ''' Consulted first on every status check, so an admin visit overrides both kinds of
        ''' closure.
        ''' </summary>
        Private ReadOnly _securityOverrideService As ISalesAvailabilitySecurityOverrideService

        Public Sub New(securityOverrideService As ISalesAvailabilitySecurityOverrideService)
            _securityOverrideService = securityOverrideService
        End Sub

        ''' <summary>
        ''' The checks run in order: admin, then site, then cinema. For example, an admin with
        ''' OnlineSalesClosed "Y" gets Open. A visitor with "Y" gets ClosedWebSite even when the
        ''' cinema could sell. A visitor with no flag and a cinema whose IsOnlineSalesAvailable is
        ''' False gets ClosedBackendSystem. The cinema argument is only read at the last step.
        ''' </summary>
        Public Function GetSalesAvailablityStatus(cinema As Cinema) As SalesAvailabilityStatus Implements ISalesAvailabilityService.GetSalesAvailablityStatus
            If _securityOverrideService.IsAdminAccess() Then Return SalesAvailabilityStatus.Open
            ' A missing key gives Nothing, which is not equal to "Y". Only the exact value "Y"
            ' closes the site.
            If ConfigurationManager.AppSettings("OnlineSalesClosed") = "Y" Then Return SalesAvailabilityStatus.ClosedWebSite
            Return If(cinema.IsOnlineSalesAvailable, SalesAvailabilityStatus.Open, SalesAvailabilityStatus.ClosedBackendSystem)
        End Function
    End Class

    Public Class LoyaltyMemberUserSessionCacheService
        Implements ILoyaltyMemberUserSessionCacheService
    End Class

    ''' <summary>
    ''' Changes to the visitor's order that the pages ask for.
    ''' </summary>
    Public Class OrderService
        Implements IOrderService

        ''' <summary>
        ''' The repositories load and save the parts of an order. _userSessionService supplies the
        ''' current visitor's user session id, which keys the in-progress order.
        ''' </summary>
        Private ReadOnly _orderConcessionRepository As IOrderConcessionRepository
        Private ReadOnly _orderRepository As IOrderRepository
        Private ReadOnly _orderTicketRepository As IOrderTicketRepository
        Private ReadOnly _orderDeliveryRepository As IOrderDeliveryRepository
        Private ReadOnly _loyaltyMemberSessionRepository As ILoyaltyMemberSessionRepository
        Private ReadOnly _userSessionService As IUserSessionService

        Public Sub New(orderConcessionRepository As IOrderConcessionRepository, orderRepository As IOrderRepository, orderTicketRepository As IOrderTicketRepository,
                       orderDeliveryRepository As IOrderDeliveryRepository, loyaltyMemberSessionRepository As ILoyaltyMemberSessionRepository, userSessionService As IUserSessionService)
            _orderConcessionRepository = orderConcessionRepository
            _orderRepository = orderRepository
            _orderTicketRepository = orderTicketRepository
            _orderDeliveryRepository = orderDeliveryRepository
            _loyaltyMemberSessionRepository = loyaltyMemberSessionRepository
            _userSessionService = userSessionService
        End Sub

        ''' <summary>
        ''' The visitor's order unless it has been paid for, with what propertiesToLoad asks for;
        ''' Nothing when there is none.
        ''' </summary>
        Public Function GetInProgressOrder(propertiesToLoad As OrderPropertiesToLoad) As Order Implements IOrderService.GetInProgressOrder
            ' The order is fetched bare for the current user session. Each flagged part is then
            ' loaded by a repository call that is given this same order object and whose result is
            ' not used.
            Dim order = _orderRepository.GetInProgressOrder(_userSessionService.GetUserSessionId())
            ' When there is no in-progress order, no part is loaded and Nothing is returned.
            If order Is Nothing Then Return Nothing
            If propertiesToLoad.Tickets Then _orderTicketRepository.LoadTicketsForOrder(order)
            If propertiesToLoad.Concessions Then _orderConcessionRepository.LoadConcessionsForOrder(order)
            If propertiesToLoad.Deliveries Then _orderDeliveryRepository.LoadDeliveriesForOrder(order)
            Return order
        End Function

        ''' <summary>
        ''' The visitor's order with everything it holds, and its loyalty member when a context is given.
        ''' </summary>
        Public Function GetEntireInProgressOrder(loyaltyMemberContext As Loyalty.ILoyaltyMemberContext) As Order Implements IOrderService.GetEntireInProgressOrder
            ' Asks for all three parts, so the returned order has tickets, concessions and
            ' deliveries loaded.
            Dim order = GetInProgressOrder(New OrderPropertiesToLoad With {.Tickets = True, .Concessions = True, .Deliveries = True})
            ' The member is loaded only when there is both an order and a context. A Nothing
            ' context returns the order without a member.
            If order IsNot Nothing AndAlso loyaltyMemberContext IsNot Nothing Then _loyaltyMemberSessionRepository.LoadLoyaltyMemberForOrder(order, loyaltyMemberContext)
            Return order
        End Function

        ''' <summary>Gift-store items that are posted need a delivery address.</summary>
        Public Function OrderRequiresDeliveryInformation(order As Order) As Boolean Implements IOrderService.OrderRequiresDeliveryInformation
            ' An order with no gift-store items gives False. For example, two e-vouchers and one
            ' posted gift give True, because the posted gift is not electronically delivered.
            Return order.GiftStoreConcessions.Any(Function(c) Not c.IsElectronicallyDelivered)
        End Function

        ''' <summary>
        ''' For a signed-in member's order: Registration when it buys a loyalty membership, BasketLoyalty
        ''' when it holds the renewal item of a loyalty programme (the loyalty server's reference data);
        ''' else Standard.
        ''' </summary>
        Public Function GetOrderPurchaseType(order As Order) As OrderPurchaseType Implements IOrderService.GetOrderPurchaseType
            ' A guest order is Standard even when it buys a membership, because the sign-in check
            ' comes first.
            If Not order.HasLoggedInAsLoyaltyMember Then Return OrderPurchaseType.Standard
            ' A membership purchase is answered without contacting the loyalty server.
            If order.IsLoyaltyActivationPurchase Then Return OrderPurchaseType.Registration
            Dim outcome As String = Nothing
            ' Builds a WebClient.Order for the order's user session and loads the loyalty
            ' reference data from it. The RenewItemId of each programme is collected, and outcome
            ' is handed to both calls.
            Dim renewItemIds = New WebClient.Order(order.UserSessionId, "", outcome, "", "", False).LoadLoyaltyMemberReferenceData(0, False, "", outcome, Nothing).Programs.Select(Function(p) p.RenewItemId)
            ' Session concessions and gift-store items are checked together, so a renewal item in
            ' either list counts.
            Dim itemIds = order.AllConcessions.Select(Function(c) c.ItemId).Concat(order.GiftStoreConcessions.Select(Function(c) c.ItemId))
            ' For example, if the renew item ids are {"R1"} and the order holds items "C5" and
            ' "R1", the result is BasketLoyalty. If no item matches, the result is Standard.
            Return If(itemIds.Any(Function(id) renewItemIds.Contains(id)), OrderPurchaseType.BasketLoyalty, OrderPurchaseType.Standard)
        End Function

        ''' <summary>
        ''' Takes one session, with its tickets, seats and concessions, out of the user session's order.
        ''' </summary>
        Public Sub CancelSession(userSessionId As String, orderSessionId As Integer)
            Dim outcome As String = Nothing
            Dim webOrder As New WebClient.Order(userSessionId, "", outcome, "", "", False)
            ' A non-zero result means the cancellation failed. The exception carries the outcome
            ' text, and the order is not persisted.
            If webOrder.CancelSession(orderSessionId, False, outcome) <> 0 Then Throw New Exception("Could not remove the session from the order: " & outcome)
            ' Only when the cancelled session was the current one does the current session move:
            ' to the first session still listed in webOrder.Sessions, or "" when the list is
            ' empty. For example, if Sessions then holds 5 and 7, the current session becomes "5".
            If webOrder.CurrentSessionID = CStr(orderSessionId) Then webOrder.CurrentSessionID = If(webOrder.Sessions.Count > 0, CStr(webOrder.Sessions(0).SessionId), "")
            ' The change of current session is only stored by this call, so it must come after the
            ' reassignment above.
            webOrder.PersistOrder(outcome)
        End Sub

        ''' <summary>
        ''' Takes the concession item (the loyalty reward of recognitionId, when one is given) out of
        ''' every session of the user session's order. deliveryCode names the delivery of a gift-store
        ''' item, which sessions' concessions do not have.
        ''' </summary>
        Public Sub RemoveConcession(userSessionId As String, concessionId As String, deliveryCode As String, recognitionId As String)
            ' Uses the userSessionId passed in, not the current visitor's. When that session has
            ' no in-progress order, nothing happens.
            Dim order = _orderRepository.GetInProgressOrder(userSessionId)
            If order Is Nothing Then Return
            ' Concessions must be loaded before the filter below, or each session's list would not
            ' hold the order's items.
            _orderConcessionRepository.LoadConcessionsForOrder(order)
            For Each orderSession In order.Sessions
                ' A concession is removed when its ItemId equals concessionId and its recognition
                ' matches. With no recognitionId, only copies without a RecognitionId match.
                ' Otherwise, only copies whose RecognitionId reads as recognitionId match. For
                ' example, given plain "A" and reward "A" with 12, recognitionId "" keeps the
                ' reward, while "12" keeps the plain one. Every matching copy in every session
                ' goes.
                Dim kept = orderSession.Concessions.Where(Function(c) c.ItemId <> concessionId OrElse
                    If(String.IsNullOrEmpty(recognitionId), c.RecognitionId.HasValue, CStr(c.RecognitionId) <> recognitionId)).ToList()
                ' A session with nothing removed is skipped, so it is not saved again.
                If kept.Count = orderSession.Concessions.Count Then Continue For
                orderSession.Concessions = kept
                ' Saves the filtered list, which must be assigned to orderSession.Concessions
                ' first. Each changed session is saved on its own.
                _orderConcessionRepository.SaveConcessionsForSession(order, orderSession.Id)
            Next
        End Sub

        ''' <summary>Cancels the user session's order at the cinema, releasing what it holds.</summary>
        Public Sub CancelOrder(userSessionId As String)
            Dim outcome As String = Nothing
            Dim webOrder As New WebClient.Order(userSessionId, "", outcome, "", "", False)
            ' Cancel returns False on failure, and the exception carries the outcome text.
            If Not webOrder.Cancel(outcome) Then Throw New Exception("Could not cancel the order: " & outcome)
        End Sub

        ''' <summary>Stores the order's gift-store items, with the deliveries they go with, in place of the stored ones.</summary>
        Public Function OrderGiftStoreConcessions(order As Order) As Boolean
            ' Any failure surfaces as an exception from the repository. Whenever the save returns,
            ' the result is True.
            _orderConcessionRepository.SaveGiftStoreConcessions(order)
            Return True
        End Function

        ''' <summary>
        ''' Stores the concessions the order holds for the session; False when the order has no such session.
        ''' </summary>
        Public Function OrderConcessions(order As Order, sessionId As Integer) As Boolean
            ' An unknown session id returns False before any save is attempted.
            If Not order.Sessions.Any(Function(s) s.Id = sessionId) Then Return False
            _orderConcessionRepository.SaveConcessionsForSession(order, sessionId)
            Return True
        End Function
    End Class

    Public Interface ICurrentSessionQueryService
        Function GetCurrentCinema(order As Order, requestCinemaId As String) As Cinema
        Function GetCurrentFilm(cinemaId As String, scheduledFilmId As String) As ScheduledFilm
    End Interface

    ''' <summary>
    ''' The cinema and film the visitor is ordering for.
    ''' </summary>
    Public Class CurrentSessionQueryService
        Implements ICurrentSessionQueryService

        Private ReadOnly _cinemaService As ICinemaService
        Private ReadOnly _scheduledFilmRepository As IScheduledFilmRepository

        Public Sub New(cinemaService As ICinemaService, scheduledFilmRepository As IScheduledFilmRepository)
            _cinemaService = cinemaService
            _scheduledFilmRepository = scheduledFilmRepository
        End Sub

        ''' <summary>The cinema the request names, else the order's.</summary>
        Public Function GetCurrentCinema(order As Order, requestCinemaId As String) As Cinema Implements ICurrentSessionQueryService.GetCurrentCinema
            ' A non-empty request id takes precedence. When it is Nothing or "", the order's
            ' CinemaId is used, and only then is order read. For example, request "" with an order
            ' at cinema "0001" calls GetById("0001").
            Return _cinemaService.GetById(If(String.IsNullOrEmpty(requestCinemaId), order.CinemaId, requestCinemaId))
        End Function

        Public Function GetCurrentFilm(cinemaId As String, scheduledFilmId As String) As ScheduledFilm Implements ICurrentSessionQueryService.GetCurrentFilm
            ' Passes both ids straight through to the repository and returns its result.
            Return _scheduledFilmRepository.GetSingleScheduledFilm(cinemaId, scheduledFilmId)
        End Function
    End Class

    ''' <summary>The member signed in on the visitor's user session.</summary>
    Public Class SessionLoyaltyMemberCache
        Implements ILoyaltyMemberCacheService

        Private ReadOnly _loyaltyMemberSessionRepository As ILoyaltyMemberSessionRepository
        Private ReadOnly _userSessionService As IUserSessionService
        Private ReadOnly _formsAuthentication As Infrastructure.Security.IFormsAuthentication

        Public Sub New(loyaltyMemberSessionRepository As ILoyaltyMemberSessionRepository, userSessionService As IUserSessionService, formsAuthentication As Infrastructure.Security.IFormsAuthentication)
            _loyaltyMemberSessionRepository = loyaltyMemberSessionRepository
            _userSessionService = userSessionService
            _formsAuthentication = formsAuthentication
        End Sub

        ''' <summary>
        ''' The forms-authentication member context for the user session finds the member in the
        ''' repository. Each call builds a new Caching.LoyaltyMember from three of the member's
        ''' fields, and no field of this class keeps it.
        ''' </summary>
        Public Function GetCurrentLoyaltyMember() As Caching.LoyaltyMember Implements ILoyaltyMemberCacheService.GetCurrentLoyaltyMember
            Dim userSessionId = _userSessionService.GetUserSessionId()
            Dim member = _loyaltyMemberSessionRepository.GetLoyaltyMemberFromUserSessionId(_formsAuthentication.GetLoyaltyMemberContext(userSessionId))
            ' When no member is tied to the user session, the result is Nothing rather than an
            ' empty member.
            If member Is Nothing Then Return Nothing
            Return New Caching.LoyaltyMember With {.CurrentMembershipId = member.MemberId, .CurrentClubId = member.CurrentClubId, .Username = member.Username}
        End Function
    End Class

    Public Class UserSessionStateService
        Implements IUserSessionStateService
    End Class

    Public Interface IAuthenticationService
        Function ValidateCredentials(request As Requests.Authentication.ValidateCredentialsRequest) As Responses.Authentication.ValidateCredentialsResponse
        Sub SignIn(request As Requests.Authentication.SignInRequest)
        Sub SignOut(request As Requests.Authentication.SignOutRequest)
        Sub RefreshLocalUser(member As LoyaltyMember, Optional expiry As Date? = Nothing)
    End Interface

    ''' <summary>
    ''' Signs loyalty members in and out. The loyalty server checks the credentials (a member id
    ''' alone names a member already known); a signed-in member is tied to the visitor's user
    ''' session for the loyalty session timeout and carries a forms-authentication ticket.
    ''' </summary>
    Public Class AuthenticationService
        Implements IAuthenticationService

        Private ReadOnly _loyaltyMemberService As ILoyaltyMemberService
        Private ReadOnly _loyaltyMemberSessionRepository As ILoyaltyMemberSessionRepository
        Private ReadOnly _userSessionService As IUserSessionService
        Private ReadOnly _formsAuthentication As Infrastructure.Security.IFormsAuthentication
        Private ReadOnly _configurationService As IInternetTicketingConfigurationService

        Public Sub New(loyaltyMemberService As ILoyaltyMemberService, loyaltyMemberSessionRepository As ILoyaltyMemberSessionRepository, userSessionService As IUserSessionService,
                       formsAuthentication As Infrastructure.Security.IFormsAuthentication, configurationService As IInternetTicketingConfigurationService)
            _loyaltyMemberService = loyaltyMemberService
            _loyaltyMemberSessionRepository = loyaltyMemberSessionRepository
            _userSessionService = userSessionService
            _formsAuthentication = formsAuthentication
            _configurationService = configurationService
        End Sub

        Public Function ValidateCredentials(request As Requests.Authentication.ValidateCredentialsRequest) As Responses.Authentication.ValidateCredentialsResponse Implements IAuthenticationService.ValidateCredentials
            ' A non-empty MemberId is looked up directly and no password is checked. Otherwise the
            ' username and password go to the loyalty server.
            Dim member = If(String.IsNullOrEmpty(request.MemberId), _loyaltyMemberService.ValidateMember(request.Username, request.Password), _loyaltyMemberService.GetMember(request.MemberId))
            If member Is Nothing Then
                ' A failed check leaves ValidationSuccessful at False and sets only the localised
                ' error message.
                Return New Responses.Authentication.ValidateCredentialsResponse With {.LocalisedErrorMessage = Infrastructure.Localisation.LoyaltySignIn.SignInFailed}
            End If
            ' Validation alone signs nobody in. The caller passes ValidatedMember, and optionally
            ' this expiry, on to SignIn. For example, a timeout of 1200 seconds gives an expiry 20
            ' minutes from now.
            Return New Responses.Authentication.ValidateCredentialsResponse With {.ValidationSuccessful = True, .ValidatedMember = member, .AccountRequiresActivation = member.RequiresActivation,
                .ValidatedMemberSessionExpiryDate = Date.Now.AddSeconds(_configurationService.LoyaltyTimeoutInSeconds)}
        End Function

        Public Sub SignIn(request As Requests.Authentication.SignInRequest) Implements IAuthenticationService.SignIn
            ' The expiry from the request takes precedence, for example the one
            ' ValidateCredentials returned. Otherwise it is now plus the loyalty session timeout.
            Dim expiry = If(request.SessionExpiryDate, Date.Now.AddSeconds(_configurationService.LoyaltyTimeoutInSeconds))
            ' The user session record is written before the forms ticket, and both get the same
            ' expiry so they lapse together. If this call throws, no ticket is issued.
            _loyaltyMemberSessionRepository.SetLoyaltyMemberForUserSession(_userSessionService.GetUserSessionId(), request.ValidatedMember, expiry)
            _formsAuthentication.SignIn(request.ValidatedMember.MemberId, expiry)
        End Sub

        Public Sub SignOut(request As Requests.Authentication.SignOutRequest) Implements IAuthenticationService.SignOut
            ' The member is untied from the user session first, and then the forms-authentication
            ' ticket is cleared.
            _loyaltyMemberSessionRepository.RemoveLoyaltyMemberFromUserSession(_userSessionService.GetUserSessionId())
            _formsAuthentication.SignOut()
        End Sub

        ''' <summary>Keeps the member, as the loyalty server now describes them, on the visitor's user session until expiry (by default for the loyalty session timeout).</summary>
        Public Sub RefreshLocalUser(member As LoyaltyMember, Optional expiry As Date? = Nothing) Implements IAuthenticationService.RefreshLocalUser
            ' Uses the same expiry fallback as SignIn, but leaves the forms-authentication ticket
            ' alone, so that ticket's expiry does not change.
            _loyaltyMemberSessionRepository.SetLoyaltyMemberForUserSession(_userSessionService.GetUserSessionId(), member, If(expiry, Date.Now.AddSeconds(_configurationService.LoyaltyTimeoutInSeconds)))
        End Sub
    End Class

    ''' <summary>A member's points balances, the first of their balance list being the default one, formatted with appSetting LoyaltyPointsDecimals.</summary>
    Public Class LoyaltyPointsService
        ''' <summary>
        ''' Formats every points figure this class returns as a string.
        ''' </summary>
        Private ReadOnly _formattingService As IFormattingService

        Public Sub New(formattingService As IFormattingService)
            _formattingService = formattingService
        End Sub

        ''' <summary>
        ''' LoyaltyPointsDecimals is read on each call. A missing or non-numeric value leaves
        ''' decimals at 0. For example, "2" formats with two decimals.
        ''' </summary>
        Private Function Format(points As Decimal) As String
            Dim decimals As Integer
            Integer.TryParse(ConfigurationManager.AppSettings("LoyaltyPointsDecimals"), decimals)
            Return _formattingService.FormatLtyPoints(points, decimals)
        End Function

        Public Function GetDefaultBalanceType(member As LoyaltyMember) As BalanceType
            ' An empty balance list gives Nothing. Otherwise the first entry is cast to
            ' BalanceType.
            Return If(member.BalanceList.Count > 0, DirectCast(member.BalanceList(0), BalanceType), Nothing)
        End Function

        Public Function GetDefaultPointsBalance(member As LoyaltyMember) As Decimal
            Dim balance = GetDefaultBalanceType(member)
            ' A member with no balances has 0 points. Otherwise PointsRemaining is converted with
            ' CDec.
            Return If(balance Is Nothing, 0D, CDec(balance.PointsRemaining))
        End Function

        Public Function GetDefaultPointsBalanceFormatted(member As LoyaltyMember) As String
            Return Format(GetDefaultPointsBalance(member))
        End Function

        Public Function GetPointsBalances(member As LoyaltyMember) As List(Of ViewModels.LoyaltyPointsBalanceViewModel)
            ' The index from Select marks only the first balance as default, the same one
            ' GetDefaultBalanceType picks. An empty balance list gives an empty list.
            Return member.BalanceList.Cast(Of BalanceType)().Select(Function(b, i) New ViewModels.LoyaltyPointsBalanceViewModel With {
                .Name = b.Name, .PointsRemainingFormatted = Format(CDec(b.PointsRemaining)), .IsDefault = i = 0}).ToList()
        End Function
    End Class

End Namespace

Namespace Domain.Caching

    ''' <summary>The signed-in member as the site keeps them for the visitor's session.</summary>
    Public Class LoyaltyMember
        ''' <summary>
        ''' SessionLoyaltyMemberCache fills this from the member's MemberId. CurrentClubId and
        ''' Username are copied as they are.
        ''' </summary>
        Public Property CurrentMembershipId As String
        Public Property CurrentClubId As Integer
        Public Property Username As String
    End Class

End Namespace

Namespace Domain.ViewModels

    ''' <summary>One of a member's points balances, as the reward shop's script shows it.</summary>
    Public Class LoyaltyPointsBalanceViewModel
        Public Property Name As String
        Public Property PointsRemainingFormatted As String
        ''' <summary>
        ''' True only for the balance at index 0 of the member's balance list.
        ''' </summary>
        Public Property IsDefault As Boolean
    End Class

End Namespace
