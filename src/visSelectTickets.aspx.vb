' Drives the ticket-selection step of an online order for one cinema session. It works out the
' cinema and session from the request or the in-progress order, loads the ticket types on sale,
' and shows them in category tabs, with extra tabs for third-party member and voucher tickets.
' When the form is submitted, the posted quantities become ticket data that the order ticket
' domain service adds to the order. Page_Load sets the order of work: the order is loaded before
' the ids are resolved, and the cinema before the session and film. Ajax requests to add or remove
' voucher tickets are answered and return before seating, version tracking and ticket loading run.
' The fields _order, _cinema, _session and _ticketTypesForSession are shared by nearly every
' member, so markup helpers assume Page_Load has filled them. After a successful order the page
' redirects to seat selection, concessions or confirmation.
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports Ninject
Imports Vista
Imports Vista.Connect
Imports Vista.Connect.Services

Imports Vista.Web.Repository
Imports InternetTicketing.Domain.Services
Imports Vista.WebServices.Security
Imports InternetTicketing.Domain.Configuration
Imports InternetTicketing.Infrastructure
Imports InternetTicketing.Infrastructure.Routing

Partial Class visSelectTickets
    Inherits OrderPage

    ''' <summary>
    ''' Key for this page's localised texts, passed to visUtilities.ReadText by StartOrder and
    ''' GetPageLanguageText.
    ''' </summary>
    Private Const ClassName As String = "visSelectTickets"

#Region "Ajax Request/Response Models"

    ''' <summary>
    ''' JSON body of the AddVoucherTicket Ajax operation, read through GetAjaxRequest in
    ''' ExecuteAjaxOperation. The PIN goes to the domain service with the barcode. A failed response
    ''' can set voucherRequiresPIN so the client can ask for one and resend.
    ''' </summary>
    <Runtime.Serialization.DataContract()>
    Class AddVoucherTicketRequest
        <Runtime.Serialization.DataMember()> Public Property voucherBarcode As String
        <Runtime.Serialization.DataMember()> Public Property voucherPIN As String
    End Class

    ''' <summary>
    ''' Reply to AddVoucherTicket. On failure at most isValid, errorMessage and voucherRequiresPIN
    ''' are set. On success the ticket fields describe the voucher ticket just added, and
    ''' priceEachInCents has the per-ticket fee removed when fees are shown at total level.
    ''' </summary>
    <Runtime.Serialization.DataContract()>
    Class AddVoucherTicketResponse
        <Runtime.Serialization.DataMember()> Public Property isValid As Boolean
        <Runtime.Serialization.DataMember()> Public Property errorMessage As String
        <Runtime.Serialization.DataMember()> Public Property voucherRequiresPIN As Boolean
        <Runtime.Serialization.DataMember()> Public Property ticketTypeCode As String
        <Runtime.Serialization.DataMember()> Public Property description As String
        <Runtime.Serialization.DataMember()> Public Property priceEachInCents As Integer
        <Runtime.Serialization.DataMember()> Public Property isAllocated As Boolean
        <Runtime.Serialization.DataMember()> Public Property seatCount As Integer
        ''' <summary>
        ''' Nullable because the added ticket's fee amount can be Nothing; AddVoucherTicket then
        ''' reports the full price in priceEachInCents.
        ''' </summary>
        <Runtime.Serialization.DataMember()> Public Property TotalTicketFeesPerTicketInCents As Integer?
        <Runtime.Serialization.DataMember()> Public Property TotalTicketFeesPerTicketInCentsForDisplay As String
    End Class

    ''' <summary>
    ''' Only the barcode is needed to find the voucher ticket to remove. ExecuteAjaxOperation
    ''' answers this request with an empty order response rather than a typed reply.
    ''' </summary>
    <Runtime.Serialization.DataContract()>
    Class RemoveVoucherTicketRequest
        <Runtime.Serialization.DataMember()> Public Property voucherBarcode As String
    End Class

#End Region

#Region "Dependencies"
    ''' <summary>
    ''' Each dependency is resolved from the shared dependency kernel by a field initialiser when
    ''' the page object is created. None is passed in through the constructor.
    ''' </summary>
    Private ReadOnly _cinemaRepository As IReadOnlyRepository(Of Cinema) = Vista.Web.DependencyModule.Kernel.Get(Of IReadOnlyRepository(Of Cinema))()
    Private ReadOnly _scheduledFilmRepository As Connect.Repositories.IScheduledFilmRepository = Vista.Web.DependencyModule.Kernel.Get(Of Connect.Repositories.IScheduledFilmRepository)()
    Private ReadOnly _similarSessionTicketPriceGroupingService As Connect.Services.ISimilarSessionTicketPriceGroupingService = Vista.Web.DependencyModule.Kernel.Get(Of Connect.Services.ISimilarSessionTicketPriceGroupingService)()
    Private ReadOnly _configurationService As Connect.Services.IConfigurationService = Vista.Web.DependencyModule.Kernel.Get(Of Connect.Services.IConfigurationService)()
    Private ReadOnly _formattingService As Connect.Services.IFormattingService = Vista.Web.DependencyModule.Kernel.Get(Of Connect.Services.IFormattingService)()
    Private ReadOnly _cinemaService As Connect.Services.ICinemaService = Vista.Web.DependencyModule.Kernel.Get(Of Connect.Services.ICinemaService)()
    Private ReadOnly _ticketDataService As Connect.Services.ITicketDataService = Vista.Web.DependencyModule.Kernel.Get(Of Connect.Services.ITicketDataService)()
    Private ReadOnly _orderSessionService As Connect.Services.IOrderSessionService = Vista.Web.DependencyModule.Kernel.Get(Of Connect.Services.IOrderSessionService)()
    Private ReadOnly _orderLoyaltyService As Connect.Services.IOrderLoyaltyService = Vista.Web.DependencyModule.Kernel.Get(Of Connect.Services.IOrderLoyaltyService)()
    Private ReadOnly _orderTicketService As Connect.Services.IOrderTicketService = Vista.Web.DependencyModule.Kernel.Get(Of Connect.Services.IOrderTicketService)()
    ''' <summary>
    ''' Concrete domain service that changes the order: it orders tickets, adds and removes voucher
    ''' tickets, and maps tickets to ticket data. Page_Load sets its WebClientOrder before any of
    ''' these run.
    ''' </summary>
    Private ReadOnly _orderTicketDomainService As OrderTicketDomainService = Vista.Web.DependencyModule.Kernel.Get(Of OrderTicketDomainService)()
    Private ReadOnly _userSessionService As Connect.Services.IUserSessionService = Vista.Web.DependencyModule.Kernel.Get(Of Connect.Services.IUserSessionService)()
    Private ReadOnly _internetTicketingConfigurationService As IInternetTicketingConfigurationService = Vista.Web.DependencyModule.Kernel.Get(Of IInternetTicketingConfigurationService)()
    Private ReadOnly _ticketingProcessConcessionItemService As Connect.Services.ITicketingProcessConcessionItemService = Vista.Web.DependencyModule.Kernel.Get(Of Connect.Services.ITicketingProcessConcessionItemService)()
    Private ReadOnly _formsAuthentication As InternetTicketing.Infrastructure.Security.IFormsAuthentication = Vista.Web.DependencyModule.Kernel.Get(Of InternetTicketing.Infrastructure.Security.IFormsAuthentication)()
    Private ReadOnly _concessionSaleSettings As Connect.Configuration.IConcessionSaleSettings = Vista.Web.DependencyModule.Kernel.Get(Of Connect.Configuration.IConcessionSaleSettings)()
    Private ReadOnly _errorMessageDisplaySettings As InternetTicketing.Domain.Configuration.IErrorMessageDisplaySettings = Vista.Web.DependencyModule.Kernel.Get(Of InternetTicketing.Domain.Configuration.IErrorMessageDisplaySettings)()
#End Region

#Region "Page Member Variables"
    ''' <summary>
    ''' In-progress order for the user session, or Nothing when none has been started. Many members
    ''' return early on Nothing, and AddVoucherTicket creates an order on demand.
    ''' </summary>
    Private _order As Order
    Private _cinema As Cinema
    Private _session As Session
    Private _scheduledFilm As ScheduledFilm
    ''' <summary>
    ''' Ticket types on sale for _session, set by LoadTickets. In a seat-first order it is narrowed
    ''' to the area categories and seat counts already ordered.
    ''' </summary>
    Private _ticketTypesForSession As IEnumerable(Of SessionTicketType)
    ''' <summary>
    ''' Set only by LoadSimilarSessions, and only when some ticket type is dynamically priced.
    ''' Otherwise it stays Nothing, which the dynamic pricing properties test for before use.
    ''' </summary>
    Private _similarTicketPriceGroupedSessions As SimilarTicketPriceGroupedSessions
    Private _loggedInLoyaltyMember As Vista.Loyalty.Interpreter.LoyaltyMember
    ''' <summary>
    ''' True when concession sales are off or the cinema has no concession items for the ticketing
    ''' process. It decides whether GetNextPageUrl skips the concessions page, and LoadSettings
    ''' copies it to a hidden field.
    ''' </summary>
    Private _hideConcessions As Boolean
    ''' <summary>
    ''' True only when the session uses allocated seating and manual seat selection is enabled; set
    ''' by LoadSeatAllocation.
    ''' </summary>
    Private _seatSelectionEnabled As Boolean
    ''' <summary>
    ''' Built in Page_Load from the order and the txtDateOrderChanged field. Ajax operations return
    ''' before it is created, so it is Nothing during them.
    ''' </summary>
    Private _orderVersionTracker As WebFormsOrderVersionTracker
    ''' <summary>
    ''' "1" for the primary language and "2" otherwise; used as the language argument for text
    ''' lookups and for seat and concession page URLs.
    ''' </summary>
    Private mstrCurrentLang As String
    ''' <summary>
    ''' Order fetched by user session id through visUtilities.GetOrder. It is handed to the domain
    ''' service and supplies member card hashes in SetCardhashOnCardPromotionTickets.
    ''' </summary>
    Private _webClientOrder As Connect.WebClient.Order
#End Region

    ''' <summary>
    ''' Finds the order's session entry whose Id, as a string, equals the page's session id. Returns
    ''' Nothing when there is no order or this session has not been added yet. SingleOrDefault
    ''' throws if more than one entry matches.
    ''' </summary>
    Private ReadOnly Property CurrentOrderSession As SessionOrder
        Get
            If _order Is Nothing Then
                Return Nothing
            End If
            Return _order.Sessions.SingleOrDefault(Function(s) Convert.ToString(s.Id) = _session.SessionId)
        End Get
    End Property

    ''' <summary>
    ''' True only when all three conditions hold: loyalty integration exists, configuration requires
    ''' login to buy, and the visitor is not authenticated. Page_PreRender hides the ticket
    ''' selection panel in that case.
    ''' </summary>
    Private ReadOnly Property IsInLoginRequiredMode As Boolean
        Get
            If _configurationService.HasLoyaltyIntegration AndAlso _internetTicketingConfigurationService.RequireLoginForTicketPurchase AndAlso Not _formsAuthentication.IsAuthenticated Then
                Return True
            End If
            Return False
        End Get
    End Property

#Region "View Helper Properties And Methods"

    Protected ReadOnly Property Formatter As Connect.Services.IFormattingService
        Get
            Return _formattingService
        End Get
    End Property

    ''' <summary>
    ''' Ticket types grouped by category, leaving out the voucher and third-party categories,
    ''' ordered by TicketCategoriesComparer. Set in LoadTickets and used by the markup and
    ''' GetSelectedCategoryTabIndex.
    ''' </summary>
    Protected Property CategoryTabs As IEnumerable(Of IGrouping(Of TicketCategories, SessionTicketType))
    Protected Property ThirdPartyMemberTickets As IEnumerable(Of SessionTicketType)
    Protected Property MaxTicketsPerTransaction As Integer
    Protected Property HasOnlineVoucherIntegration As Boolean
    ''' <summary>
    ''' Relies on LoadTickets having set ThirdPartyMemberTickets.
    ''' </summary>
    Protected ReadOnly Property HasThirdPartyMemberTickets As Boolean
        Get
            Return ThirdPartyMemberTickets.Any()
        End Get
    End Property

    ''' <summary>
    ''' Set by StartOrder when the domain service rejects the order, together with the message the
    ''' markup shows.
    ''' </summary>
    Protected Property OrderTicketsValidationFailed As Boolean
    Protected Property OrderTicketsValidationMessage As String
    ''' <summary>
    ''' Set by StartOrder when cookies are required but not detected; ordering is then not
    ''' attempted.
    ''' </summary>
    Protected Property CookiesAreNotEnabled As Boolean
    Protected Property CookiesAreNotEnabledMessage As String
    ''' <summary>
    ''' Starts from the EnableSeatFirstOrdering setting in LoadDisplaySettings. LoadSeatAllocation
    ''' clears it when seat selection is off. LoadTickets clears it when the current order session
    ''' has no seat selection available.
    ''' </summary>
    Protected Property IsSeatFirstOrder As Boolean

    Protected ReadOnly Property CurrentSession As Session
        Get
            Return _session
        End Get
    End Property

    Protected ReadOnly Property HasDynamicallyPricedTickets As Boolean
        Get
            Return _ticketTypesForSession.Any(Function(t) t.IsDynamicallyPriced)
        End Get
    End Property

#Region "Dynamic Pricing Controls"

    ''' <summary>
    ''' Guards every other dynamic pricing property; false when no grouping was loaded.
    ''' </summary>
    Protected ReadOnly Property HasSimilarSessionsToChoose As Boolean
        Get
            Return _similarTicketPriceGroupedSessions IsNot Nothing AndAlso _similarTicketPriceGroupedSessions.HasAny
        End Get
    End Property

    Protected ReadOnly Property SimilarSessionsForDisplay As IEnumerable(Of Session)
        Get
            ' Does not check for Nothing, so callers should test HasSimilarSessionsToChoose first.
            Return _similarTicketPriceGroupedSessions.Sessions
        End Get
    End Property

    ''' <summary>
    ''' A grouping whose key is the ticket type whose PriceInCents is shown as the cheapest price,
    ''' and whose elements are the sessions grouped under it. Nothing when there are no similar
    ''' sessions.
    ''' </summary>
    Protected ReadOnly Property CheapestAvailableTicket As IGrouping(Of SessionTicketType, Session)
        Get
            If Not HasSimilarSessionsToChoose Then
                Return Nothing
            End If
            Return _similarTicketPriceGroupedSessions.CheapestTicketPriceSessionGrouping
        End Get
    End Property

    Protected ReadOnly Property IsCheapestTicketAvailableForAllSimilarSessions As Boolean
        Get
            Return _similarTicketPriceGroupedSessions IsNot Nothing AndAlso _similarTicketPriceGroupedSessions.IsCheapestTicketAvailableForAllSimilarSessions
        End Get
    End Property

    Protected ReadOnly Property CheapestTicketDisplayTimes As String
        Get
            If CheapestAvailableTicket Is Nothing Then
                Return Nothing
            End If
            ' Distinct drops repeated showtimes before formatting. For example, sessions at 18:00,
            ' 18:00 and 20:30 give two formatted times joined with ", ".
            Dim similarSessionTimes As IEnumerable(Of Date) = (From s In CheapestAvailableTicket Select s.Showtime).Distinct
            Return String.Join(", ", From showtime In similarSessionTimes Select Formatter.FormatTime(showtime))
        End Get
    End Property

    Protected ReadOnly Property CheapestTicketDisplayPrice As String
        Get
            ' Dereferences CheapestAvailableTicket without a check, so use it only when
            ' HasSimilarSessionsToChoose is true.
            Return Formatter.FormatCurrency(CheapestAvailableTicket.Key.PriceInCents, True, Nothing, True)
        End Get
    End Property

#End Region


#Region "Order Voucher Ticket Methods"


    ''' <summary>
    ''' Loads the voucher user control and gives it the current language and the vouchers already on
    ''' this session. It renders the control to a string instead of adding it to the page's control
    ''' tree.
    ''' </summary>
    Protected Function RenderVoucherControl() As String
        Dim voucherControl As Controls.VoucherControl = LoadControl("~/Controls/VoucherControl.ascx")
        voucherControl.IsPrimaryLanguage = IsPrimaryLanguage
        voucherControl.OrderedVouchersTickets = OrderedVouchersTickets
        voucherControl.Visible = True
        Dim sb As New StringWriter()
        Dim tw As New HtmlTextWriter(sb)
        voucherControl.RenderControl(tw)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Renders the member-ticket control to a string in the same way, giving it the ticket types,
    ''' the tickets already ordered, the formatter, the user session id, the fee display mode and
    ''' the sales channel.
    ''' </summary>
    Protected Function RenderThirdPartyMemberTicketsControl() As String
        Dim memberTicketControl As Controls.ThirdPartyMemberTicketsControl = LoadControl("~/Controls/ThirdPartyMemberTicketsControl.ascx")
        memberTicketControl.IsPrimaryLanguage = IsPrimaryLanguage
        memberTicketControl.ThirdPartyMemberTickets = Me.ThirdPartyMemberTickets
        memberTicketControl.OrderedThirdPartyMemberTickets = Me.OrderedThirdPartyMemberTickets
        memberTicketControl.Formatter = Me.Formatter
        memberTicketControl.UserSessionId = _userSessionService.GetUserSessionId()
        ' Fees are flagged as shown at total level only in ShowAtTotalLevel mode, the same mode in
        ' which GetTicketPriceInCents removes them from the displayed price.
        memberTicketControl.TicketFeesExplicitAtTotalLevel = (_configurationService.TicketFeeDisplayMode = Connect.Configuration.Ticketing.ETicketFeeDisplayMode.ShowAtTotalLevel)
        memberTicketControl.SalesChannel = _internetTicketingConfigurationService.SalesChannel

        ' The card number is set only when a loyalty member is logged in; otherwise the control
        ' keeps its default.
        If _loggedInLoyaltyMember IsNot Nothing Then
            memberTicketControl.LoggedInMemberCardNumber = _loggedInLoyaltyMember.CardNumber
        End If

        Dim sb As New StringWriter()
        Dim tw As New HtmlTextWriter(sb)
        memberTicketControl.RenderControl(tw)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty list, when there is no order. The session id text is parsed to
    ''' an integer to compare with each ticket's SessionId.
    ''' </summary>
    Protected ReadOnly Property OrderedVouchersTickets As IEnumerable(Of Ticket)
        Get
            If _order Is Nothing Then
                Return Nothing
            End If
            Return _order.VoucherTickets.Where(Function(t) t.SessionId = Integer.Parse(_session.SessionId))
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the order has no third-party member tickets at all. Otherwise this
    ''' session's member tickets are grouped by the order ticket service.
    ''' </summary>
    Protected ReadOnly Property OrderedThirdPartyMemberTickets As IEnumerable(Of GroupedTicket)
        Get
            If _order Is Nothing OrElse Not _order.HasAnyThirdPartyMemberTickets Then
                Return Nothing
            End If
            Return _orderTicketService.GetGroupedTicketList(_order.ThirdPartyMemberTickets.Where(Function(t) t.SessionId = Integer.Parse(_session.SessionId)))
        End Get
    End Property


#End Region

#Region "Template Properties And Methods"

    ''' <summary>
    ''' Drives the breadcrumb: forward navigation stays disabled until this is true, except in
    ''' seat-first orders.
    ''' </summary>
    Protected ReadOnly Property HasSelectedTicketsForThisSession As Boolean
        Get
            If _order Is Nothing Then
                Return False
            End If
            Return _order.GetTicketsForSession(_session).Any()
        End Get
    End Property

    ''' <summary>
    ''' Prefers FilmHOPK, then FilmHOCode, then the scheduled film id, each with its own prefix so
    ''' the three kinds never give the same string. For example, an empty FilmHOPK and a code of
    ''' "ABC" give "f-ABC".
    ''' </summary>
    Protected ReadOnly Property MovieIdentifier As String
        Get
            If Not String.IsNullOrWhiteSpace(_scheduledFilm.FilmHOPK) Then
                Return "h-" & _scheduledFilm.FilmHOPK
            End If
            If Not String.IsNullOrWhiteSpace(_scheduledFilm.FilmHOCode) Then
                Return "f-" & _scheduledFilm.FilmHOCode
            End If
            Return "m-" & _scheduledFilm.ScheduledFilmId
        End Get
    End Property

    Protected ReadOnly Property MovieTitle As String
        Get
            Return _scheduledFilm.GetDisplayTitle().GetTranslation(IsPrimaryLanguage)
        End Get
    End Property

    Protected ReadOnly Property SessionTime As DateTime
        Get
            Return _session.Showtime
        End Get
    End Property

    Protected ReadOnly Property ScreenName As String
        Get
            Return _session.GetDisplayScreenName().GetTranslation(IsPrimaryLanguage)
        End Get
    End Property

    Protected ReadOnly Property CinemaName As String
        Get
            Return _cinema.GetDisplayName().GetTranslation(IsPrimaryLanguage)
        End Get
    End Property


    ''' <summary>
    ''' Takes the fee for the configured sales channel and has the helper turn it into the
    ''' included-fee text for the current fee display mode.
    ''' </summary>
    Protected Function GetTicketFeeForDisplay(ticketType As SessionTicketType) As String
        Dim ticketFeeInCentsForDisplay As Integer = ticketType.GetTotalTicketFeeAmountInCents(_internetTicketingConfigurationService.SalesChannel)
        Return Vista.Connect.Formatters.TicketFeeDisplayHelper.GetIncludedTicketFeeDescription(ticketFeeInCentsForDisplay, _formattingService, _configurationService.TicketFeeDisplayMode)
    End Function

    ''' <summary>
    ''' Returns the fee only in ShowAtTotalLevel mode, where it is shown separately from the price;
    ''' in every other mode it returns 0.
    ''' </summary>
    Protected Function GetTicketFeeInCents(ticketType As SessionTicketType) As Integer
        If _configurationService.TicketFeeDisplayMode <> Connect.Configuration.Ticketing.ETicketFeeDisplayMode.ShowAtTotalLevel Then
            Return 0
        End If

        Return ticketType.GetTotalTicketFeeAmountInCents(_internetTicketingConfigurationService.SalesChannel)
    End Function

    ''' <summary>
    ''' In ShowAtTotalLevel mode the fee is taken off the shown price, so this value plus
    ''' GetTicketFeeInCents equals PriceInCents. For example, 1500 cents with a 200 cent fee shows
    ''' 1300 here and 200 as the fee. Otherwise the full price is returned.
    ''' </summary>
    Protected Function GetTicketPriceInCents(ticketType As SessionTicketType) As Long
        If _configurationService.TicketFeeDisplayMode = Connect.Configuration.Ticketing.ETicketFeeDisplayMode.ShowAtTotalLevel Then
            Return ticketType.PriceInCents - ticketType.GetTotalTicketFeeAmountInCents(_internetTicketingConfigurationService.SalesChannel)
        Else
            Return ticketType.PriceInCents
        End If
    End Function

    ''' <summary>
    ''' Counts ordered ticket entries, not a quantity field: each ticket in the current order
    ''' session with the same type code and loyalty recognition id adds one. Returns 0 when there is
    ''' no order, no session list, or no entry for this session.
    ''' </summary>
    Protected Function GetSelectedTicketQuantity(ticketType As SessionTicketType) As Integer
        If _order Is Nothing OrElse _order.Sessions Is Nothing Then
            Return 0
        End If

        If CurrentOrderSession Is Nothing Then
            Return 0
        End If

        Return (From t In CurrentOrderSession.Tickets _
                Where t.TicketTypeCode = ticketType.TicketTypeCode _
                And t.LoyaltyRecognitionId = ticketType.LoyaltyRecognitionId
                Select t).Count()
    End Function

    ''' <summary>
    ''' Lower-cased enum name used as an HTML id; for example, Standard gives "standard".
    ''' </summary>
    Protected Shared Function GetTicketCategoryHtmlId(category As TicketCategories) As String
        Return category.ToString().ToLower()
    End Function

    ''' <summary>
    ''' Any other category, Voucher included, returns an empty string.
    ''' </summary>
    Protected Shared Function GetTicketCategoryDisplayName(category As TicketCategories) As String
        Select Case category
            Case TicketCategories.Standard
                Return Localisation.SelectTickets.TicketCategoryStandard
            Case TicketCategories.Loyalty
                Return Localisation.SelectTickets.TicketCategoryLoyalty
            Case TicketCategories.ThirdParty
                Return "3rd Party Tickets"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Chooses the tab to open first. It is the first category tab holding a selected ticket.
    ''' Failing that, it is the third-party member tab or the voucher tab when those hold ordered
    ''' tickets. Otherwise it is 0.
    ''' </summary>
    Protected Function GetSelectedCategoryTabIndex() As Integer
        If CategoryTabs Is Nothing OrElse Not CategoryTabs.Any Then
            Return 0
        End If

        Dim firstNonEmptyTab = CategoryTabs.FirstOrDefault(Function(ticketTypesForTab)
                                                               For Each ticketType In ticketTypesForTab
                                                                   If GetSelectedTicketQuantity(ticketType) > 0 Then
                                                                       Return True
                                                                   End If
                                                               Next
                                                               Return False
                                                           End Function)
        ' The indexes of the member and voucher tabs count one category tab before them, one more
        ' when a loyalty tab exists, and the member tab before the voucher tab. With a loyalty tab
        ' and member tickets, the member tab is 2 and the voucher tab 3; with neither, both are 1.
        Dim thirdPartyMemberTabIndex As Integer = 1
        Dim voucherTabIndex As Integer = 1
        If CategoryTabs.Any(Function(t) t.Key = TicketCategories.Loyalty) Then
            thirdPartyMemberTabIndex += 1
            voucherTabIndex += 1
        End If
        If HasThirdPartyMemberTickets Then
            voucherTabIndex += 1
        End If

        If firstNonEmptyTab Is Nothing Then
            If HasThirdPartyMemberTickets AndAlso OrderedThirdPartyMemberTickets IsNot Nothing AndAlso OrderedThirdPartyMemberTickets.Any Then
                Return thirdPartyMemberTabIndex
            End If
            If HasOnlineVoucherIntegration AndAlso OrderedVouchersTickets IsNot Nothing AndAlso OrderedVouchersTickets.Any Then
                Return voucherTabIndex
            End If
            Return 0
        End If

        ' Finds the matched tab's position by comparing category keys.
        For i As Integer = 0 To CategoryTabs.Count - 1
            If CategoryTabs(i).Key() = firstNonEmptyTab.Key Then
                Return i
            End If
        Next

        Return 0
    End Function

    Protected Function GetScreenName(scheduledSession As Session) As String
        Return scheduledSession.GetDisplayScreenName().GetTranslation(IsPrimaryLanguage)
    End Function

#End Region

#Region "Add/Remove Voucher Tickets"

    ''' <summary>
    ''' Returns isValid False with no message when online voucher redemption is off. Otherwise it
    ''' makes sure an order exists, and the domain service checks the barcode and PIN against the
    ''' cinema, session and loyalty context and adds the ticket.
    ''' </summary>
    Private Function AddVoucherTicket(addVoucherRequest As AddVoucherTicketRequest) As AddVoucherTicketResponse
        Dim response As New AddVoucherTicketResponse()
        If Not InternetTicketingConfigurationService.AllowOnlineVoucherRedemption Then
            response.isValid = False
            Return response
        End If

        If _order Is Nothing Then
            ' The new order carries the user session id and cinema id; ExecuteAjaxOperation passes
            ' this _order to WriteOrderAjaxResponse.
            _order = CreateNewOrder()
        End If
        Dim userSessionId As String = _userSessionService.GetUserSessionId()
        Dim loyaltyMemberContext As Connect.Loyalty.ILoyaltyMemberContext = FormsAuthentication.GetLoyaltyMemberContext(userSessionId)

        Dim voucherBarcode = addVoucherRequest.voucherBarcode
        Dim validationResult As AddVoucherTicketToOrderResponse = _orderTicketDomainService.AddVoucherTicketFromBarcode(voucherBarcode, _order, _cinema, _session, loyaltyMemberContext, addVoucherRequest.voucherPIN)

        response.isValid = validationResult.IsValid
        ' On failure the domain error becomes a localised message, and the PIN flag tells the
        ' client to ask for a PIN.
        If Not validationResult.IsValid Then
            response.errorMessage = GetAddVoucherTicketToOrderValidationMessage(validationResult.ValidationError)
            response.voucherRequiresPIN = validationResult.ValidationError.VoucherTicketRequriesPIN
            Return response
        End If

        Dim addedVoucherTicket As Ticket = validationResult.VoucherTicketAddedToOrder
        response.ticketTypeCode = addedVoucherTicket.TicketTypeCode
        response.description = addedVoucherTicket.GetDisplayDescription().GetTranslation(IsPrimaryLanguage)
        response.isAllocated = addedVoucherTicket.IsAllocatedSeat
        response.seatCount = addedVoucherTicket.SeatCount

        ' In ShowAtTotalLevel mode the fee is taken off the price, as GetTicketPriceInCents does
        ' for listed tickets. For example, PriceEachInCents 1200 with a 150 fee reports 1050. A
        ' Nothing fee leaves the full price.
        Dim ticketFeeDisplayMode As Connect.Configuration.Ticketing.ETicketFeeDisplayMode = _configurationService.TicketFeeDisplayMode
        response.TotalTicketFeesPerTicketInCents = addedVoucherTicket.TotalTicketFeeAmountInCents
        response.TotalTicketFeesPerTicketInCentsForDisplay = Vista.Connect.Formatters.TicketFeeDisplayHelper.GetIncludedTicketFeeDescription(addedVoucherTicket.TotalTicketFeeAmountInCents, _formattingService, ticketFeeDisplayMode)
        If (ticketFeeDisplayMode = Connect.Configuration.Ticketing.ETicketFeeDisplayMode.ShowAtTotalLevel) AndAlso (addedVoucherTicket.TotalTicketFeeAmountInCents IsNot Nothing) Then
            response.priceEachInCents = addedVoucherTicket.PriceEachInCents - addedVoucherTicket.TotalTicketFeeAmountInCents.Value
        Else
            response.priceEachInCents = addedVoucherTicket.PriceEachInCents
        End If

        Return response
    End Function

    ''' <summary>
    ''' Does nothing when redemption is off or there is no order to remove from.
    ''' </summary>
    Private Sub RemoveVoucherTicket(removeVoucherRequest As RemoveVoucherTicketRequest)
        If Not InternetTicketingConfigurationService.AllowOnlineVoucherRedemption Then
            Return
        End If

        If _order Is Nothing Then
            Return
        End If

        _orderTicketDomainService.RemoveVoucherTicket(removeVoucherRequest.voucherBarcode, _order, _cinema, _session)
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Dispatches on the "op" query value. Any other value does nothing here and writes no
    ''' response.
    ''' </summary>
    Private Sub ExecuteAjaxOperation()
        Dim operation As String = Request.QueryString.Get("op")
        If operation = "AddVoucherTicket" Then
            Dim request As AddVoucherTicketRequest = GetAjaxRequest(Of AddVoucherTicketRequest)()

            Dim response As AddVoucherTicketResponse = AddVoucherTicket(request)
            WriteOrderAjaxResponse(response, _order)
        ElseIf operation = "RemoveVoucherTicket" Then
            Dim request As RemoveVoucherTicketRequest = GetAjaxRequest(Of RemoveVoucherTicketRequest)()
            RemoveVoucherTicket(request)
            WriteEmptyOrderAjaxResponse(_order)
        End If
    End Sub

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Relative path the base page uses for this page.
    ''' </summary>
    Protected Overrides Function GetPagePath() As String
        Return "visSelectTickets.aspx"
    End Function

    ''' <summary>
    ''' Ajax calls come back to this page with the cinema and session ids from the hidden text
    ''' fields, so Page_Load can resolve the same cinema and session on the Ajax request.
    ''' </summary>
    Protected Overrides Function GetQueryStringParamsForAjaxMethod(methodName As String) As String
        Return $"cinemacode={txtCinemaId.Text}&txtSessionId={txtSessionId.Text}"
    End Function

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    End Sub

    ''' <summary>
    ''' Sets the language code before any handler that builds URLs or reads texts.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitializeComponent()

        If IsPrimaryLanguage Then
            mstrCurrentLang = "1"
        Else
            mstrCurrentLang = "2"
        End If
    End Sub

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Runs first because the IsSeatFirstOrder it sets is read later by LoadSeatAllocation,
        ' LoadTickets and the redirect check.
        LoadDisplaySettings()

        Dim userSessionId As String = UserSessionService.GetUserSessionId()
        ' GetOrder throws when the user session id is empty or the order lookup does not return
        ' "OK".
        _webClientOrder = GetOrder(userSessionId)
        _orderTicketDomainService.WebClientOrder = _webClientOrder
        _order = LoadInProgressOrder()

        _loggedInLoyaltyMember = GetLoggedInLoyaltyMember(_order)
        ResetOrderForNewPurchase(_webClientOrder, _order)

        ' Ids must be resolved before the session id is written to the order and before the cinema
        ' is fetched by the id in txtCinemaId.
        LoadCinemaAndSessionIdsFromRequest()
        SetCurrentSessionForOrder()

        _cinema = _cinemaRepository.GetById(txtCinemaId.Text)

        ' Computed before LoadSettings, which copies it into a hidden field.
        _hideConcessions = Not (_concessionSaleSettings.AllowConcessionSales AndAlso
            _ticketingProcessConcessionItemService.CinemaHasConcessionItemsForSaleForTicketingProcess(_cinema))

        LoadSettings()

        ' The session needs the cinema's ID. The film is then looked up from the session's
        ' ScheduledFilmId, and the session is added to the film's session list.
        _session = LoadSession(_cinema.ID, txtSessionId.Text)
        _scheduledFilm = _scheduledFilmRepository.GetSingleScheduledFilm(_cinema.ID, _session.ScheduledFilmId)
        _scheduledFilm.Sessions.Add(_session)
        EnsureSiteIsOpenForSales(_cinema)

        ' Ajax voucher operations only need the order, cinema and session, so they are answered
        ' here and skip seating, version checks and ticket loading.
        If IsAjaxMethod() Then
            ExecuteAjaxOperation()
            Return
        End If

        ' Must come before the redirect check because LoadSeatAllocation can clear
        ' IsSeatFirstOrder.
        LoadSeatAllocation()
        RedirectIfSeatFirstOrder()

        _orderVersionTracker = New WebFormsOrderVersionTracker(_order, txtDateOrderChanged, Me)
        EnsureOrderIsOkToEdit(_order, _session, _orderVersionTracker)
        LoadTickets()

        ' Runs after LoadTickets, whose seat-first narrowing can leave no ticket types at all.
        EnsureSessionHasTicketsForSale()

        LoadSimilarSessions(_session)
        SetupSignInControl()
        SetupBreadcumbControl()
        SetupCartControl()
        SetupCountdownControl()
        SetupSessionOverviewControl()
    End Sub

    ''' <summary>
    ''' Runs late so the panel's visibility reflects the final authentication state for this
    ''' request.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        SelectTicketsPanel.Visible = Not IsInLoginRequiredMode
    End Sub

    ''' <summary>
    ''' Skips the lookup when no ticket type is dynamically priced, leaving any earlier grouping in
    ''' place. StartOrder calls it again after reloading tickets when a dynamic ticket stops being
    ''' available.
    ''' </summary>
    Private Sub LoadSimilarSessions(sessionToRetreiveSimilarSessionsFor As Session)
        If _ticketTypesForSession.All(Function(t) Not t.IsDynamicallyPriced) Then
            Return
        End If
        _similarTicketPriceGroupedSessions = _similarSessionTicketPriceGroupingService.GetTodaysSimilarSessions(sessionToRetreiveSimilarSessionsFor, _internetTicketingConfigurationService.SalesChannel)
    End Sub

    Private Sub SetupSessionOverviewControl()
        SessionOverviewControl.Cinema = _cinema
        SessionOverviewControl.Session = _session
        SessionOverviewControl.ScheduledFilm = _scheduledFilm
        SessionOverviewControl.Formatter = Formatter
        SessionOverviewControl.IsPrimaryLanguage = IsPrimaryLanguage
    End Sub

    ''' <summary>
    ''' Turns a missing user session id or a lookup result other than "OK" into an exception, so
    ''' callers always get a non-Nothing order.
    ''' </summary>
    Private Function GetOrder(userSessionId As String) As Connect.WebClient.Order

        If String.IsNullOrEmpty(userSessionId) Then
            Throw New Exception("Customer ID cannot be resolved, therefore could not make an order for this customer as could not uniquely identify them.")
        End If

        Dim lObjOrder As Connect.WebClient.Order
        Dim lStrResult As String = Nothing
        lObjOrder = visUtilities.GetOrder(userSessionId, lStrResult)

        If lObjOrder Is Nothing OrElse lStrResult <> "OK" Then
            Throw New Exception(String.Format("There was a problem getting your local order. Outcome: {0}", lStrResult))
        End If

        Return lObjOrder
    End Function

    ''' <summary>
    ''' Seats already taken by non-voucher tickets on this session, summed by SeatCount. For
    ''' example, one ticket with SeatCount 2 and one with SeatCount 1 give 3.
    ''' </summary>
    Protected Function SeatsRequired() As Integer
        Return _order.GetTicketsForSession(_session).Where(Function(t) Not t.IsVoucher).Sum(Function(t) t.SeatCount)
    End Function

    ''' <summary>
    ''' Marks the page's session as the order's current one; skipped when there is no order yet.
    ''' </summary>
    Private Sub SetCurrentSessionForOrder()
        If _order Is Nothing Then
            Return
        End If
        _order.CurrentSessionId = CType(txtSessionId.Text, Integer)
    End Sub

    ''' <summary>
    ''' Sends a seat-first order to seat selection first, but only for a non-Ajax request on a
    ''' session new to the order. An order returning to this session stays here to pick tickets for
    ''' seats already chosen.
    ''' </summary>
    Private Sub RedirectIfSeatFirstOrder()
        If Not IsSeatFirstOrder Then
            Return
        End If
        If IsAjaxMethod() Then
            Return
        End If
        If Not IsNewSession(_order) Then
            Return
        End If
        Response.Redirect(TicketingUrls.GetSelectSeatsUrl(RequestCinemaId, RequestSessionId, IsPrimaryLanguage))
    End Sub

    ''' <summary>
    ''' With no ticket types on sale, the visitor is sent to the no-tickets error page.
    ''' </summary>
    Private Sub EnsureSessionHasTicketsForSale()
        If Not _ticketTypesForSession.Any() Then
            NoTicketsAvailableForSessionRedirect()
            Return
        End If
    End Sub

    ''' <summary>
    ''' Forward navigation is always disabled in seat-first orders; otherwise it is disabled only
    ''' until this session has selected tickets. Seating is hidden when seat selection is off.
    ''' </summary>
    Private Sub SetupBreadcumbControl()
        Dim options As Breadcrumb.Options = UIUtilities.GetBreadcrumbOptions(_cinema, IsPrimaryLanguage)
        If IsSeatFirstOrder Then
            options.SeatFirst = True
            options.DisableForwardNavigation = True
        Else
            ' Parsed as DisableForwardNavigation = (HasSelectedTicketsForThisSession = False).
            options.DisableForwardNavigation = HasSelectedTicketsForThisSession = False
        End If
        If Not _seatSelectionEnabled Then
            options.HideSeating = True
        Else
            ' Seating is mandatory only when seat selection is forced and the cinema does not
            ' allow automatic seat allocation.
            options.SeatingMandatory = Not (Not InternetTicketingConfigurationService.ForceSeatSelection OrElse ' Don't make seating mandatory if its not being forced
                _cinemaService.CinemaAllowsAutomaticSeatAllocation(_cinema)) ' Don't make seating mandatory (even if seats are forced) if the cinema has enough seats in a row for the basket quantity
        End If
        BreadcrumbControl.Breadcrumb = New Breadcrumb(Breadcrumb.Step.Tickets, options)
    End Sub

    ''' <summary>
    ''' Builds an order in memory with the user session id and this cinema; used only when a voucher
    ''' is added with no order present.
    ''' </summary>
    Private Function CreateNewOrder() As Order
        Dim userSessionId As String = UserSessionService.GetUserSessionId()
        Dim order As New Order
        order.UserSessionId = userSessionId
        order.CinemaId = _cinema.ID
        Return order
    End Function

    ''' <summary>
    ''' Seat-first ordering makes sense only when seats can be picked, so the flag is cleared
    ''' whenever seat selection is unavailable.
    ''' </summary>
    Private Sub LoadSeatAllocation()
        _seatSelectionEnabled = _session.IsAllocatedSeating AndAlso InternetTicketingConfigurationService.EnableManualSeatSelection

        If Not _seatSelectionEnabled Then
            IsSeatFirstOrder = False
            Return
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the order's loyalty member data when the member is authenticated. It then fetches
    ''' ticket types filtered by client class with fees included, and splits them into category tabs
    ''' and member tickets.
    ''' </summary>
    Private Sub LoadTickets()
        Dim userSessionId As String = UserSessionService.GetUserSessionId()
        Dim loyaltyMemberContext As Connect.Loyalty.ILoyaltyMemberContext = FormsAuthentication.GetLoyaltyMemberContext(userSessionId)
        If loyaltyMemberContext.IsAuthenticated Then
            RefreshLoyaltyMemberData()
        End If
        Dim options As New Connect.Services.GetTicketsForSessionOptions With {
                .SalesChannelFilter = InternetTicketingConfigurationService.ClientClass,
                .LoyaltyMemberContext = loyaltyMemberContext,
                .IncludeTicketPriceFees = True
            }
        _ticketTypesForSession = _ticketDataService.GetTicketsForSession(_session, options)

        ' In a seat-first order, keeps only ticket types in the area categories already ordered
        ' for this session, then only those whose SeatCount fits within SeatsRequired. For
        ' example, with 3 seats held, a SeatCount 4 type is dropped. Without seat selection on the
        ' current order session, the page falls back to the normal flow.
        If IsSeatFirstOrder Then
            _ticketDataService.LoadChildTickets(_cinema.ID, _session.PriceGroupCode, _ticketTypesForSession)
            Dim ticketTypesAlreadyOrderedForSession As New HashSet(Of String)(From t In _order.GetTicketsForSession(_session) Select t.TicketTypeCode)
            Dim areaCategoriesAlreadyOrderedForSession As New HashSet(Of String)(From t In _ticketTypesForSession Where ticketTypesAlreadyOrderedForSession.Contains(t.TicketTypeCode) Select t.AreaCategoryCode)
            _ticketTypesForSession = From t In _ticketTypesForSession Where areaCategoriesAlreadyOrderedForSession.Contains(t.AreaCategoryCode)
            If _order.CurrentSession IsNot Nothing AndAlso _order.CurrentSession.IsSeatSelectionAvailable Then
                _ticketTypesForSession = From ticketTypeForSession In _ticketTypesForSession Where ticketTypeForSession.SeatCount <= SeatsRequired()
            Else
                IsSeatFirstOrder = False
            End If
            ' Turns the query chain into a list so its filters, which call SeatsRequired and read
            ' the hash sets, run only once.
            _ticketTypesForSession = _ticketTypesForSession.ToList()
        End If

        ' Voucher and third-party types are left out of the tabs because they have their own
        ' controls.
        CategoryTabs = _ticketTypesForSession.Where(Function(t) t.TicketCategory <> TicketCategories.Voucher) _
                                             .Where(Function(t) t.TicketCategory <> TicketCategories.ThirdParty) _
                                             .GroupBy(Function(t) t.TicketCategory) _
                                             .OrderBy(Function(grouping) grouping.Key, New TicketCategoriesComparer())

        ThirdPartyMemberTickets = (From tt In _ticketTypesForSession.Where(Function(t) t.TicketCategory = TicketCategories.ThirdParty)
                                   Select tt).ToList()
    End Sub

    ''' <summary>
    ''' Each breadcrumb step first tries to order the posted tickets and redirects only when that
    ''' succeeds.
    ''' </summary>
    Private Sub BreadClick(sender As Object, e As InternetTicketing.Controls.WebForms.BreadcrumbClickEventArgs) Handles BreadcrumbControl.Click
        Select Case e.Step
            Case Breadcrumb.Step.Concessions
                OnSelectConcessionsBreadcrumbClick()
            Case Breadcrumb.Step.Seating
                OnSelectSeatsBreadcrumbClick()
            Case Breadcrumb.Step.Confirm
                OnConfirmBreadcrumbClick()
        End Select
    End Sub

    Private Sub NoTicketsAvailableForSessionRedirect()
        RedirectToErrorPage(InternalUrls.ErrorMessage.NoTickets)
    End Sub

    Private Sub RefreshLoyaltyMemberData()
        If _order IsNot Nothing Then
            _orderLoyaltyService.RefreshLoyaltyMemberData(_order)
        End If
    End Sub

    Private Sub OnSelectSeatsBreadcrumbClick()
        If StartOrder() Then
            Response.Redirect(visUtilities.GetSelectSeatsURL(mstrCurrentLang))
        End If
    End Sub

    ''' <summary>
    ''' Goes to seat selection instead of concessions when the order session still needs seats and
    ''' the order is not seat-first.
    ''' </summary>
    Private Sub OnSelectConcessionsBreadcrumbClick()
        If StartOrder() Then
            Dim url As String
            If Not IsSeatFirstOrder AndAlso _orderSessionService.IsSeatSelectionRequriedForOrderSession(CurrentOrderSession, _cinema) Then
                url = visUtilities.GetSelectSeatsURL(mstrCurrentLang)
            Else
                url = visUtilities.GetSelectConcessionsURL(mstrCurrentLang)
            End If
            Response.Redirect(url)
        End If
    End Sub

    Private Sub OnConfirmBreadcrumbClick()
        If StartOrder() Then
            Response.Redirect(GetLastPageUrl)
        End If
    End Sub

    ''' <summary>
    ''' Submit button: orders the posted tickets, then redirects through GetNextPageUrl; on failure
    ''' the page re-renders with the validation message.
    ''' </summary>
    Private Sub OnOrderTicketsButtonClick(sender As Object, e As EventArgs) Handles ibtnOrderTickets.ServerClick
        If StartOrder() Then
            Response.Redirect(GetNextPageUrl)
        End If
    End Sub

    ''' <summary>
    ''' Returns False after setting the flags and message the markup shows; True means the tickets
    ''' were ordered and the caller may redirect.
    ''' </summary>
    Private Function StartOrder() As Boolean
        If FailsCookieRequirements() Then
            CookiesAreNotEnabled = True
            CookiesAreNotEnabledMessage = visUtilities.ReadText(ClassName, mstrCurrentLang, "lblError_CookieNotDetected", "")
            Return False
        End If

        Dim addTicketsResult = OrderTickets()
        If Not addTicketsResult.IsValid Then
            Dim orderTicketsAtCinemaResult = addTicketsResult.ValidationError.OrderTicketsAtCinemaResult
            ' When a dynamically priced ticket was no longer for sale, ticket types and similar
            ' sessions are reloaded so the re-rendered page shows current prices.
            If orderTicketsAtCinemaResult IsNot Nothing AndAlso orderTicketsAtCinemaResult.DynamicTicketUnavailableForSale Then
                LoadTickets()
                LoadSimilarSessions(_session)
            End If
            OrderTicketsValidationMessage = GetOrderTicketsValidationMessage(addTicketsResult.ValidationError)
            OrderTicketsValidationFailed = True
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Goes to seat selection when it is enabled, available for the current order session and not
    ''' already done seat-first. Otherwise it goes to concessions unless they are hidden, and to
    ''' confirmation after that.
    ''' </summary>
    Private Function GetNextPageUrl() As String
        If _seatSelectionEnabled AndAlso CurrentOrderSession.IsSeatSelectionAvailable AndAlso Not IsSeatFirstOrder Then
            Return visUtilities.GetSelectSeatsURL(mstrCurrentLang)
        ElseIf _hideConcessions = False Then
            Return visUtilities.GetSelectConcessionsURL(mstrCurrentLang)
        Else
            Return TicketingUrls.GetConfirmUrl(IsPrimaryLanguage)
        End If
    End Function

    ''' <summary>
    ''' Used by the confirm breadcrumb: goes to confirmation unless the order session still needs
    ''' seat selection.
    ''' </summary>
    Private Function GetLastPageUrl() As String
        If Not IsSeatFirstOrder AndAlso _orderSessionService.IsSeatSelectionRequriedForOrderSession(CurrentOrderSession, _cinema) Then
            Return visUtilities.GetSelectSeatsURL(mstrCurrentLang)
        Else
            Return TicketingUrls.GetConfirmUrl(IsPrimaryLanguage)
        End If
    End Function
    ''' <summary>
    ''' Enforced only when the RequireCookiesToOrder app setting is "Y"; a missing setting counts as
    ''' "N" through Nz.
    ''' </summary>
    Private Function FailsCookieRequirements() As Boolean
        If Connect.WebClient.Utility.Nz(System.Configuration.ConfigurationManager.AppSettings("RequireCookiesToOrder"), "N") = "Y" AndAlso Not visUtilities.CheckCookieEnabled(Context) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Only form entries with a positive quantity reach the mapping.
    ''' </summary>
    Private Function GetSelectedTickets() As List(Of Connect.WebClient.TicketData)
        Dim ticketsFromPost = (From t In GetTicketsFromFormPost() Where t.Quantity > 0)
        Dim selectedTicketData As New List(Of Connect.WebClient.TicketData)
        MapFormPostTicketsToTicketData(ticketsFromPost, selectedTicketData)
        Return selectedTicketData
    End Function

    ''' <summary>
    ''' Skips posted entries that match no loaded ticket type, and entries that match a third-party
    ''' member type. Member tickets already in the order are added back in OrderTickets. Each kept
    ''' entry is mapped by the domain service and given its seat allocation flag and quantity.
    ''' </summary>
    Private Sub MapFormPostTicketsToTicketData(formPostTickets As IEnumerable(Of FormPostTicket), ticketDataList As List(Of Connect.WebClient.TicketData))
        For Each formPostTicket In formPostTickets
            Dim sessionTicket As SessionTicketType = (From t In _ticketTypesForSession
                    Where t.TicketTypeCode = formPostTicket.TicketTypeCode _
                    And t.LoyaltyRecognitionId = formPostTicket.LoyaltyRecognitionId _
                    And t.LoyaltyRecognitionSequenceNumber = formPostTicket.LoyaltyRecognitionSequenceNumber).SingleOrDefault
            If sessionTicket Is Nothing Then
                Continue For
            End If
            If sessionTicket.IsThirdPartyMemberTicket Then
                Continue For
            End If
            Dim ticketData = _orderTicketDomainService.MapTicketTypeToTicketData(sessionTicket)
            ticketData.IsSeatAllocationOn = sessionTicket.IsAllocatableSeating
            ticketData.Qty = formPostTicket.Quantity
            ticketDataList.Add(ticketData)
        Next
    End Sub

    ''' <summary>
    ''' Form keys look like "ticket-{type};x-{recognition id};y-{sequence}", and each part's value
    ''' is the text between its first and second hyphen. For example, "ticket-ADULT;r-;s-0" posted
    ''' with "2" gives type ADULT, an empty recognition id, sequence 0 and quantity 2.
    ''' </summary>
    Private Function GetTicketsFromFormPost() As IEnumerable(Of FormPostTicket)
        Dim collectedTickets As New List(Of FormPostTicket)

        Dim ticketKeys As IEnumerable(Of String) = (From key As String In Request.Form.OfType(Of String)() Where key.StartsWith("ticket-")).Distinct()
        For Each key In ticketKeys
            Dim parts As String() = key.Split(";"c)
            Dim ticketTypeCode As String = parts(0).Split("-"c)(1)
            Dim loyaltyRecognitionId As String = parts(1).Split("-"c)(1)
            Dim loyaltyRecognitionSequenceNumber As Integer = 0
            ' A non-numeric sequence number leaves 0.
            Integer.TryParse(parts(2).Split("-"c)(1), loyaltyRecognitionSequenceNumber)
            Dim quantityAsString As String = Request.Form(key)
            Dim quantity As Integer

            ' Non-numeric quantities and quantities below 1 are dropped.
            If Not Integer.TryParse(quantityAsString, quantity) Then
                Continue For
            End If
            If (quantity < 1) Then
                Continue For
            End If
            collectedTickets.Add(New FormPostTicket() With {
                                 .TicketTypeCode = ticketTypeCode,
                                 .LoyaltyRecognitionId = loyaltyRecognitionId,
                                 .LoyaltyRecognitionSequenceNumber = loyaltyRecognitionSequenceNumber,
                                 .Quantity = quantity})
        Next
        Return collectedTickets
    End Function

    ''' <summary>
    ''' One parsed form entry; the type code, recognition id and sequence number together identify
    ''' the ticket type.
    ''' </summary>
    Private Class FormPostTicket
        Public Property TicketTypeCode As String
        Public Property LoyaltyRecognitionId As String
        Public Property LoyaltyRecognitionSequenceNumber As Integer
        Public Property Quantity As Integer
    End Class

    ''' <summary>
    ''' When the order has a last update time, the timer starts from it, so the countdown runs from
    ''' that time and does not restart on each page. The limit comes from configuration in seconds.
    ''' </summary>
    Private Sub SetupCountdownControl()
        If _order Is Nothing Then
            Return
        End If

        Dim tracker As New InternetTicketing.Domain.OrderTimeTracker()
        If _order.LastUpdatedTime IsNot Nothing Then
            tracker.StartTime = _order.LastUpdatedTime
        End If

        tracker.TimeLimit = InternetTicketingConfigurationService.OrderTimeLimitInSeconds

        countdownTimer.OrderTimeTracker = tracker
        countdownTimer.TimeoutUrl = TicketingUrls.GetTimeoutUrl(TimeoutPageModes.ShowMessage, IsPrimaryLanguage, "")
        countdownTimer.Visible = True
    End Sub

    ''' <summary>
    ''' On postbacks the ids come back through the text fields' view state, so they are set only on
    ''' first load. Query-string ids win. Otherwise the order's cinema is used, with the requested
    ''' session for multi-session orders and the order's current session in other cases.
    ''' </summary>
    Private Sub LoadCinemaAndSessionIdsFromRequest()
        If IsPostBack Then
            Return
        End If
        txtCinemaId.EnableViewState = True
        txtSessionId.EnableViewState = True
        If Not String.IsNullOrEmpty(RequestCinemaId) Then
            txtCinemaId.Text = RequestCinemaId
            txtSessionId.Text = RequestSessionId
        ElseIf _order IsNot Nothing AndAlso _order.CinemaId <> "" Then
            txtCinemaId.Text = _order.CinemaId
            If InternetTicketingConfigurationService.AllowMultiSessionOrders AndAlso Not String.IsNullOrEmpty(RequestSessionId) Then
                txtSessionId.Text = RequestSessionId
            Else
                txtSessionId.Text = CType(_order.CurrentSessionId, String)
            End If
        End If
    End Sub

    Private Sub SetupSignInControl()
        Me.SignInWidget.Order = _order
    End Sub

    ''' <summary>
    ''' The cart hides tickets in seat-first orders.
    ''' </summary>
    Private Sub SetupCartControl()
        cart.Order = _order
        cart.CurrentSessionName = _scheduledFilm.GetDisplayTitle.GetTranslation(IsPrimaryLanguage)
        cart.CurrentSession = _session
        cart.HideTickets = IsSeatFirstOrder
    End Sub

    ''' <summary>
    ''' Posted selections are joined with this session's voucher and third-party member tickets
    ''' already in the order, so those go to the domain service together with the new selection.
    ''' </summary>
    Private Function OrderTickets() As Vista.Web.ValidationResult(Of OrderTicketsResult)
        Dim selectedTickets As List(Of Connect.WebClient.TicketData) = GetSelectedTickets()

        If _order IsNot Nothing Then
            Dim existingTickets As New List(Of Ticket)
            Dim voucherTicketsForSession As IEnumerable(Of Ticket) = From t In _order.GetTicketsForSession(_session) Where Not String.IsNullOrEmpty(t.VoucherBarcode) Select t
            existingTickets.AddRange(voucherTicketsForSession)
            Dim existingMemberTickets As IEnumerable(Of Ticket) = From t In _order.GetTicketsForSession(_session) Where t.IsThirdPartyMemberTicket
            existingTickets.AddRange(existingMemberTickets)

            selectedTickets.AddRange(_orderTicketDomainService.MapTicketListToTicketDataList(existingTickets))

            ' When nothing is selected at all but the order already holds tickets, a new
            ' ValidationResult is returned without calling the domain service.
            If Not selectedTickets.Any AndAlso _order.AllTickets.Any Then
                Return New Vista.Web.ValidationResult(Of OrderTicketsResult)()
            End If
        End If

        Dim hasMaxOnlyOneAllocatedSeatInOrderedSeats = False
        Dim hasWholeAllocatedRowOrded = False
        ' In seat-first orders two flags come from the session order. All seats selected with some
        ' seats ordered sets the first; all seats selected with none ordered sets the second. They
        ' are never both true.
        If IsSeatFirstOrder Then
            Dim currentOrderSessionOrder As SessionOrder = _order.Sessions.FirstOrDefault(Function(os) os.Id = CInt(_session.SessionId))
            hasMaxOnlyOneAllocatedSeatInOrderedSeats = currentOrderSessionOrder.HasSelectedAllSeats AndAlso currentOrderSessionOrder.HasOrderedAnySeats
            hasWholeAllocatedRowOrded = currentOrderSessionOrder.HasSelectedAllSeats AndAlso Not currentOrderSessionOrder.HasOrderedAnySeats
        End If
        Dim userSessionId As String = UserSessionService.GetUserSessionId()
        Dim loyaltyMemberContext As Connect.Loyalty.ILoyaltyMemberContext = FormsAuthentication.GetLoyaltyMemberContext(userSessionId)

        SetCardhashOnCardPromotionTickets(selectedTickets)
        Return _orderTicketDomainService.OrderTickets(_order, selectedTickets, _session, loyaltyMemberContext, _orderVersionTracker, _cinema, hasMaxOnlyOneAllocatedSeatInOrderedSeats, hasWholeAllocatedRowOrded)
    End Function

    ''' <summary>
    ''' Copies the member card hash from the first web client order ticket with the same TicketType;
    ''' selections without a match keep their current hash.
    ''' </summary>
    Private Sub SetCardhashOnCardPromotionTickets(ByRef selectedTickets As List(Of Connect.WebClient.TicketData))
        For Each sessionTicket In selectedTickets
            Dim orderTicket = _webClientOrder.AllTickets.FirstOrDefault(Function(t) t.TicketType = sessionTicket.TicketType)
            If orderTicket IsNot Nothing Then
                sessionTicket.MemberTicketCardNumberHash = orderTicket.MemberCardHash
            End If
        Next
    End Sub


    ''' <summary>
    ''' AddTicketsToOrderResult wins when both results are set. Throws when neither is set, so call
    ''' it only for a failed result.
    ''' </summary>
    Private Function GetOrderTicketsValidationMessage(result As OrderTicketsResult) As String
        If result.AddTicketsToOrderResult Is Nothing AndAlso result.OrderTicketsAtCinemaResult Is Nothing Then
            Throw New Exception("Cannot display validation message when OrderTicketsResult contains no validation errors.")
        End If
        If result.AddTicketsToOrderResult IsNot Nothing Then
            Return GetAddTicketsToOrderValidationMessage(result.AddTicketsToOrderResult)
        End If
        If result.OrderTicketsAtCinemaResult IsNot Nothing Then
            Return GetOrderTicketsAtCinemaValidationMessage(result.OrderTicketsAtCinemaResult)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Flags are checked in a fixed order and the first one set gives the message; Nothing when no
    ''' flag is set.
    ''' </summary>
    Private Function GetAddTicketsToOrderValidationMessage(validationError As AddTicketsToOrderValidationResult) As String
        If validationError.MaxTicketQtyPerOrderExceeded Then
            Return String.Format(Localisation.SelectTickets.MaxTicketQtyPerOrderExceeded, validationError.MaximumNumberOfTicketsAllowed)
        End If

        If validationError.TicketsSpanMultipleAreas Then
            Return GetPageLanguageText("lblError_MultipleAreasSelected")
        End If

        If validationError.InsufficientLoyaltyPoints Then
            Return Localisation.SelectTickets.InsufficientLoyaltyPoints
        End If

        If validationError.MaxMemberCardTicketQtyExceeded Then
            Return String.Format(Localisation.SelectTickets.MaxMemberCardTicketQtyExceeded, validationError.MaximumNumberOfMemberTicketsAllowed)
        End If

        If validationError.MaxMemberCardTicketTypesExceeded Then
            Return Localisation.SelectTickets.MaxMemberCardTicketTypesExceeded
        End If

        If validationError.ThirdPartyMemberTicketValidation IsNot Nothing Then
            Return GetThirdPartyMemberTicketValidationMessage(validationError.ThirdPartyMemberTicketValidation)
        End If

        If validationError.MaxDynamicallyPricedTicketQtyPerOrderExceeded Then
            Return String.Format(Localisation.SelectTickets.MaxDynamicallyPricedTicketQtyPerOrderExceeded, validationError.MaximumNumberOfDynamicallyPricedTicketsAllowed)
        End If

        If validationError.MemberTicketsMustBeOrderedSeperately Then
            Return Localisation.SelectTickets.MemberTicketsMustBeOrderedSeperately
        End If

        If validationError.TicketPromotionsNotValid Then
            Return Localisation.SelectTickets.TicketPromotionsNotValid
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' A denial returns the reason text given by the validation result as is, without localisation.
    ''' </summary>
    Private Shared Function GetThirdPartyMemberTicketValidationMessage(validateThirdPartyMemberTicketsResult As ValidateThirdPartyMemberTicketsResult) As String
        If validateThirdPartyMemberTicketsResult.CardNumberRequired Then
            Return Localisation.SelectTickets.ThirdPartyMemberTicketCardNumberRequired
        End If

        If validateThirdPartyMemberTicketsResult.ApprovalDenied Then
            Return validateThirdPartyMemberTicketsResult.ApprovalDeniedReason
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' The first flag set gives the message, checked in the order shown; Nothing when none is set.
    ''' </summary>
    Private Shared Function GetOrderTicketsAtCinemaValidationMessage(result As Connect.Services.OrderTicketsAtCinemaResult) As String
        If result.InsufficientTicketsRemainingForSession Then
            Return Localisation.SelectTickets.InsufficientTicketsRemainingForSession
        End If

        If result.LoyaltyTicketRequiresMemberLogin Then
            Return Localisation.SelectTickets.MustLoginToUseLoyaltyTickets
        End If

        If result.UnableToAllocateAllSeatsInASingleRow Then
            Return Localisation.SelectTickets.UnableToAllocateAllSeatsInASingleRow
        End If

        If result.DynamicTicketUnavailableForSale Then
            Return Localisation.SelectTickets.DynamicTicketUnavailableForSale
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A user-friendly error message from validation comes before every flag. The
    ''' DisplayUserFriendlyErrors setting decides whether its text is appended to the generic
    ''' message.
    ''' </summary>
    Private Function GetVoucherValidationMessage(validationError As VoucherBarcodeValidationResult) As String
        If Not String.IsNullOrEmpty(validationError.UserFriendlyErrorMessage) Then
            If _errorMessageDisplaySettings.DisplayUserFriendlyErrors Then
                Return String.Format("{0} {1}", Localisation.SelectTickets.UnableToValidateBarcode, validationError.UserFriendlyErrorMessage)
            Else
                Return Localisation.SelectTickets.UnableToValidateBarcode
            End If
        End If
        If validationError.BarcodeAlreadyExistsInOrder Then
            Return Localisation.SelectTickets.VoucherBarcodeAlreadyExistsInOrder
        End If

        If validationError.IsInvalidBarcode Then
            Return Localisation.SelectTickets.InvalidVoucherBarcode
        End If

        If validationError.IsNotAvailableForSalesChannel Then
            Return Localisation.SelectTickets.VoucherBarcodeIsNotAvailableForSalesChannel
        End If

        If validationError.ComplimentaryTicketIsInvalidForSession Then
            Return Localisation.SelectTickets.CannotUseVoucherBarcodeCompTicket
        End If

        ' Without loyalty integration the login requirement is reported as an invalid barcode.
        If validationError.LoyaltyTicketRequiresMemberLogin Then
            If Not _configurationService.HasLoyaltyIntegration Then
                Return Localisation.SelectTickets.InvalidVoucherBarcode
            End If
            Return Localisation.SelectTickets.MustLoginToUseVoucherTicket
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Empty barcode and wrong PIN come first, then the voucher validation error, then the
    ''' add-to-order error.
    ''' </summary>
    Private Function GetAddVoucherTicketToOrderValidationMessage(result As AddVoucherTicketToOrderValidationResult) As String
        If result.VoucherBarcodeIsEmpty Then
            Return Localisation.SelectTickets.NoVoucherEntered
        ElseIf result.IncorrectVoucherPIN Then
            Return Localisation.SelectTickets.InvalidVoucherPIN
        ElseIf result.VoucherValidationResult IsNot Nothing Then
            Return GetVoucherValidationMessage(result.VoucherValidationResult.ValidationError)
        ElseIf result.AddTicketsToOrderValidationResult IsNot Nothing Then
            Return GetAddTicketsToOrderValidationMessage(result.AddTicketsToOrderValidationResult.ValidationError)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes Y/N flags into hidden page fields. It depends on _hideConcessions, so it must run
    ''' after that field is computed.
    ''' </summary>
    Private Sub LoadSettings()
        txtForceSeatSelection.Value = If(InternetTicketingConfigurationService.ForceSeatSelection, "Y", "N")
        txtEnableManualSeatSelection.Value = If(InternetTicketingConfigurationService.EnableManualSeatSelection, "Y", "N")
        txtEnableConcessionSales.Value = If(Not _hideConcessions, "Y", "N")
    End Sub

    ''' <summary>
    ''' Reads configuration into the display properties before any other Page_Load step uses them.
    ''' </summary>
    Private Sub LoadDisplaySettings()
        MaxTicketsPerTransaction = InternetTicketingConfigurationService.MaxTicketsPerOrder
        HasOnlineVoucherIntegration = InternetTicketingConfigurationService.AllowOnlineVoucherRedemption
        IsSeatFirstOrder = InternetTicketingConfigurationService.EnableSeatFirstOrdering
    End Sub

    ''' <summary>
    ''' Reads a page text for the current language code, falling back to defaultText.
    ''' </summary>
    Private Function GetPageLanguageText(languageKey As String, Optional defaultText As String = Nothing) As String
        Return visUtilities.ReadText(ClassName, mstrCurrentLang, languageKey, defaultText)
    End Function
End Class
