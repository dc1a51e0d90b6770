' Drives seat selection for an in-progress ticket order on a Web Forms page. Page_Init reads seat
' display settings, then Page_Load loads the domain order, cinema, session and film, fetches the
' separate WebClient order (mobjOrder), and checks that seat selection is allowed and the order
' may be edited. On a postback that carries seat data, the standard flow sets the selected seats
' on mobjOrder, while seat-first mode adds the area's default ticket, reserves the seats and may
' order the tickets directly. A success sets _isValidToContinue, which Next_Click and
' Breadcrumb_Click read to redirect onward; otherwise the seat plan, cart, breadcrumb, overview
' and countdown controls are configured for display. Each time mobjOrder is persisted, _order is
' reloaded and the version tracker is updated so that later edit checks see the new timestamp.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports Ninject
Imports norraNix.Utilities.Routing
Imports InternetTicketing.Domain
Imports InternetTicketing.Infrastructure
Imports InternetTicketing.Infrastructure.Localisation
Imports InternetTicketing.Infrastructure.Routing
Imports Vista.Connect
Imports Vista.Connect.Repositories
Imports Vista.Connect.Services
Imports Vista.Web
Imports Vista.Web.Repository
Imports Vista.Web.Routing
Imports Vista.Connect.Configuration

Partial Public Class visSelectSeats
    Inherits OrderPage

#Region " Constructor"

    ''' <summary>
    ''' Web Forms creates the page through its parameterless constructor, so every dependency is
    ''' resolved here from the shared Ninject kernel rather than injected, and the collection
    ''' properties start empty so rendering works in the standard flow where LoadTicketTypes never
    ''' runs.
    ''' </summary>
    Public Sub New()
        Me.AreaCategories = New List(Of AreaCategory)()
        Me.DefaultTicketTypes = New Dictionary(Of String, SessionTicketType)()
        Me.TicketTypeCount = New Dictionary(Of String, Integer)(0)
        ' IsAllocated is constructed with True as its argument; in seat-first mode LoadTicketTypes
        ' replaces it with the per-area result from the session area category service.
        Me.IsAllocated = New DefaultDictionary(Of String, Boolean)(True)
        m_dictPageCache = New Dictionary(Of String, Object)()

        _areaCategoryRepository = DependencyModule.Kernel.Get(Of IAreaCategoryRepository)()
        _ticketDataService = DependencyModule.Kernel.Get(Of ITicketDataService)()
        _scheduledFilmRepository = DependencyModule.Kernel.Get(Of IScheduledFilmRepository)()
        _cinemaRepository = DependencyModule.Kernel.Get(Of IReadOnlyRepository(Of Cinema))()
        _orderTicketDomainService = DependencyModule.Kernel.Get(Of OrderTicketDomainService)()
        _sessionAreaCategoryService = DependencyModule.Kernel.Get(Of ISessionAreaCategoryService)()
        _formattingService = DependencyModule.Kernel.Get(Of IFormattingService)()
        _formsAuthentication = DependencyModule.Kernel.Get(Of InternetTicketing.Infrastructure.Security.IFormsAuthentication)()
        _internetTicketingConfigurationService = DependencyModule.Kernel.Get(Of InternetTicketing.Domain.Services.IInternetTicketingConfigurationService)()

        _configurationService = DependencyModule.Kernel.Get(Of IConfigurationService)()
        _webSeatingSettings = DependencyModule.Kernel.Get(Of InternetTicketing.Domain.Configuration.IWebSeatingSettings)()
        _ticketingProcessConcessionItemService = DependencyModule.Kernel.Get(Of ITicketingProcessConcessionItemService)()
        _concessionSaleSettings = DependencyModule.Kernel.Get(Of IConcessionSaleSettings)()

        _logger = DependencyModule.Kernel.Get(Of Vista.Web.ILogger)()

    End Sub

#End Region

#Region " Private Members "

    Private _order As Order
    Private _cinema As Cinema
    Private _scheduledFilm As ScheduledFilm
    Private _session As Session
    ''' <summary>
    ''' Filled only by LoadTicketTypes, which runs only in seat-first mode, and read by
    ''' InitAreaCategoryControl.
    ''' </summary>
    Private _ticketTypesForSession As IEnumerable(Of SessionTicketType)
    ''' <summary>
    ''' Set by Page_Load after seats were accepted on a postback; the click handlers run after Load
    ''' and do nothing unless it is True.
    ''' </summary>
    Private _isValidToContinue As Boolean
    ''' <summary>
    ''' Read from configuration in LoadSettings during Init, so it is known before Page_Load
    ''' branches on it.
    ''' </summary>
    Private _isSeatFirstOrder As Boolean
    Private _orderVersionTracker As IClientOrderVersionTracker

    Private ReadOnly _areaCategoryRepository As IAreaCategoryRepository
    Private ReadOnly _ticketDataService As ITicketDataService
    Private ReadOnly _scheduledFilmRepository As IScheduledFilmRepository
    Private ReadOnly _cinemaRepository As IReadOnlyRepository(Of Cinema)
    Private ReadOnly _orderTicketDomainService As OrderTicketDomainService
    Private ReadOnly _sessionAreaCategoryService As ISessionAreaCategoryService
    Private ReadOnly _formattingService As IFormattingService
    Private ReadOnly _logger As Vista.Web.ILogger
    Private ReadOnly _configurationService As IConfigurationService
    Private ReadOnly _formsAuthentication As InternetTicketing.Infrastructure.Security.IFormsAuthentication
    Private ReadOnly _internetTicketingConfigurationService As InternetTicketing.Domain.Services.IInternetTicketingConfigurationService
    Private ReadOnly _webSeatingSettings As InternetTicketing.Domain.Configuration.IWebSeatingSettings
    Private ReadOnly _ticketingProcessConcessionItemService As ITicketingProcessConcessionItemService
    Private ReadOnly _concessionSaleSettings As IConcessionSaleSettings
    ''' <summary>
    ''' WebClient representation of the same order, keyed by the user session id in GetOrder; seat
    ''' and ticket changes are made here and then persisted, after which _order is reloaded from it.
    ''' </summary>
    Private mobjOrder As WebClient.Order
    ''' <summary>
    ''' Per-request memo store; the page instance lives for one request only, so values cached here
    ''' never outlive it.
    ''' </summary>
    Private ReadOnly m_dictPageCache As Dictionary(Of String, Object)

#End Region

#Region " Public and Protected Properties "

    Protected Property AreaCategories As List(Of AreaCategory)
    Protected Property ActiveAreaCategory As String
    Protected Property ShowWheelchairSeats As Boolean
    Protected Property ShowHouseSeats As Boolean
    Protected Property ShowPlaceholderSeats As Boolean
    Protected Property ShowSofaSeats As Boolean
    Protected Property HideAllSeatViews() As Boolean
    Protected Property ErrorMessage As String
    Protected Property DefaultTicketTypes() As IDictionary(Of String, SessionTicketType)
    Protected Property TicketTypeCount() As IDictionary(Of String, Integer)
    Protected Property IsAllocated() As IDictionary(Of String, Boolean)

    ''' <summary>
    ''' Prefers the area posted in the "seating-area" form field, and otherwise falls back to the
    ''' first key of DefaultTicketTypes, which is Nothing when no ticket types were loaded.
    ''' </summary>
    Private ReadOnly Property AreaCategoryCode As String
        Get
            Dim code = Request.Form("seating-area")
            If Not String.IsNullOrEmpty(code) Then Return code
            Return DefaultTicketTypes.Keys.FirstOrDefault()
        End Get
    End Property

    ''' <summary>
    ''' Kept in ViewState so the referrer captured on the first GET survives later postbacks, whose
    ''' own referrer is this page; when none was stored it returns about:blank so callers can read
    ''' AbsolutePath without a null check.
    ''' </summary>
    Private Property OrigReferrer As Uri
        Get
            Dim url = TryCast(ViewState("OrigReferrer"), Uri)
            If url Is Nothing Then Return New Uri("about:blank")
            Return url
        End Get
        Set(ByVal value As Uri)
            ViewState("OrigReferrer") = value
        End Set
    End Property

    ''' <summary>
    ''' True only when loyalty integration exists, ticket purchase requires login and the user is
    ''' not signed in; Page_Load then ignores posted seats and Page_PreRender hides the selection
    ''' panel.
    ''' </summary>
    Protected ReadOnly Property IsInLoginRequiredMode As Boolean
        Get
            If _configurationService.HasLoyaltyIntegration AndAlso _internetTicketingConfigurationService.RequireLoginForTicketPurchase AndAlso Not _formsAuthentication.IsAuthenticated Then Return True
            Return False
        End Get
    End Property

#End Region

#Region " Event handlers "

    ''' <summary>
    ''' LoadSettings runs at Init so that UpdateSeatDisplaySettings in Page_Load can override its
    ''' flags with the cinema's own setting.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        LoadSettings()
    End Sub

    Private Sub Page_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' The order of these loads matters: the cinema may come from the order, the session needs
        ' the cinema, the film needs both, and GetOrder must populate mobjOrder before anything
        ' below touches it.
        _order = LoadInProgressOrder()
        _cinema = LoadCinema(_order)
        EnsureSiteIsOpenForSales(_cinema)
        UpdateSeatDisplaySettings(_cinema)
        _session = LoadSession(_order, _cinema)
        _scheduledFilm = _scheduledFilmRepository.GetSingleScheduledFilm(_cinema.ID, _session.ScheduledFilmId)
        GetOrder()

        ' Throws if manual seat selection is switched off or the session has unallocated seating,
        ' before any order changes are made.
        EnsureSeatsAreAvailableToSelect()

        Me.ResetOrderForNewPurchase(mobjOrder, _order)
        ' Binds the domain order to the hidden txtDateOrderChanged field, so an edit from a stale
        ' page can be detected by EnsureOrderIsOkToEdit.
        _orderVersionTracker = New WebFormsOrderVersionTracker(_order, txtDateOrderChanged, Me)
        EnsureOrderIsOkToEdit(_order, _session, _orderVersionTracker)

        ' Seat-first mode registers the session on mobjOrder and loads ticket types per area,
        ' because no tickets were chosen before reaching this page.
        If _isSeatFirstOrder Then
            SetupOrder(mobjOrder)
            If _order IsNot Nothing Then
                _order.CurrentSessionId = CInt(_session.SessionId)
            End If

            LoadTicketTypes()

            ' On the first GET, seats that were selected but not yet ordered for this session are
            ' released so the page starts from a clean state.
            If Not IsPostBack Then
                ClearExisitngSeatReservationsForSession()
            End If
        End If

        ' Temporary seat data is carried in a cookie. When the hidden field is empty, the cookie
        ' value is restored into it and the cookie is expired by giving it a past date in the
        ' response.
        If String.IsNullOrWhiteSpace(txtSeatSelectionTemp.Value) AndAlso Request.Cookies("tempSeatData") IsNot Nothing Then
            txtSeatSelectionTemp.Value = Request.Cookies("tempSeatData").Value
            Response.Cookies("tempSeatData").Expires = DateTime.Now.AddDays(-1)
        End If

        ' Writes a one-day cookie only when none was sent. On a request where the cookie was just
        ' restored above, Request.Cookies still holds it, so this block does not recreate it.
        If Request.Cookies("tempSeatData") Is Nothing AndAlso Not String.IsNullOrWhiteSpace(txtSeatSelectionTemp.Value) Then
            Dim cookie = New HttpCookie("tempSeatData")
            cookie.Value = txtSeatSelectionTemp.Value
            cookie.Expires = DateTime.Now.AddDays(1)
            Response.Cookies.Add(cookie)
        End If

        ' On a successful postback, Exit Sub skips control initialisation, because the button or
        ' breadcrumb handler that runs next redirects away from the page.
        If IsPostBack Then
            If Not IsInLoginRequiredMode AndAlso Not String.IsNullOrWhiteSpace(txtSeatInfo.Value) Then
                If Not _isSeatFirstOrder AndAlso OrderSeats() Then
                    _isValidToContinue = True
                    Exit Sub
                ElseIf _isSeatFirstOrder AndAlso ReserveSeats() Then
                    ' When the area has a single ticket type and allocated seating, the tickets
                    ' are ordered here and the user never sees the ticket selection page.
                    If Not TicketsMustBeSelected() Then
                        OrderTickets()
                    End If

                    _isValidToContinue = True
                    Exit Sub
                End If
            End If
        Else
            ' Only the first GET records the referrer; postbacks would otherwise overwrite it with
            ' this page's own address.
            OrigReferrer = Request.UrlReferrer
        End If

        InitSignInControl()
        InitAreaCategoryControl()
        InitSeatingControl()
        InitBreadcrumbControl()
        InitCart()
        SetupSessionOverviewControl()
        ' A False result means the order's time limit has run out, so the user is sent to the
        ' timeout page instead of the seat plan.
        If Not InitCountdownControl() Then
            Response.Redirect(TicketingUrls.GetTimeoutUrl(TimeoutPageModes.SessionCompleted, IsPrimaryLanguage, ""))
        End If
    End Sub

    ''' <summary>
    ''' Standard-flow seat setting: it passes the posted seat data with a trailing "|" delimiter to
    ''' mobjOrder and persists only when the call returns 0 and the session reports its seats as
    ''' selected; sOutcome receives the WebClient outcome text by reference.
    ''' </summary>
    Private Function OrderSeats() As Boolean
        Dim sSeatData = txtSeatInfo.Value & "|"
        Dim intResult As Integer
        Dim sOutcome As String

        intResult = mobjOrder.SetSelectedSeats(CInt(mobjOrder.CurrentSessionID), sSeatData, sOutcome)
        ' A return of 0 while the session still lacks selected seats falls through to Case Else,
        ' which logs "WebClient Returned 0" and shows ErrorGettingSeats.
        If intResult = 0 AndAlso CheckAllSessionSeatsAllocated() Then
            If (Not mobjOrder.PersistOrder(sOutcome)) Then Throw New Exception("Error persisting order. Outcome: " & sOutcome)
            Return True

        Else
            Select Case intResult
                Case -1
                    LogError("Could not connect to the cinema, check Network Ok, if Ok check SalesServer at Cinema.", "OrderSeats")
                    ErrorMessage = Localisation.SelectSeats.ErrorContactingCinema
                Case 1
                    LogError("'Some sort of low level system Error eg database 'down' or 'timeout'", "OrderSeats")
                    ErrorMessage = Localisation.SelectSeats.ErrorContactingCinema
                Case 2
                    LogError("WebClient Returned 2 - Invalid seat data, could not set seats.", "OrderSeats")
                    ErrorMessage = Localisation.SelectSeats.ErrorGettingSeats
                Case 3
                    LogError("The user has chosen seats that were available at time of getting seat data but have been sold by this or another sales device since then.", "OrderSeats")
                    ErrorMessage = Localisation.SelectSeats.ErrorSeatsNotAvailable
                Case 4
                    LogError("WebClient Returned 4 - Invalid seat data, could not set seats.", "OrderSeats")
                    ErrorMessage = Localisation.SelectSeats.ErrorGettingSeats
                Case Else
                    LogError("WebClient Returned " & intResult & " - Unexpected error. Check SalesSrvr and VistaDBEngine logs at cinema. Also check WebClient log at web server", "OrderSeats")
                    ErrorMessage = Localisation.SelectSeats.ErrorGettingSeats
            End Select

            ' Repopulate our order object with latest info - this refreshes the order from the db and whips it in our WebFormsOrderVersionTracker
            _order = LoadInProgressOrder()
            ' Refreshing the tracker's timestamp after the reload keeps the next postback from
            ' being rejected as an edit of an outdated order.
            _orderVersionTracker.SetClientOrderLastUpdatedTime(_order.LastUpdatedTime)

            Return False
        End If
    End Function

    ''' <summary>
    ''' Redirect order is significant: each Response.Redirect ends the response, so the first
    ''' matching step wins in this order: ticket selection, then concessions, then pay with points,
    ''' then confirm.
    ''' </summary>
    Private Sub Next_Click(sender As Object, e As EventArgs) Handles ibtnNext.ServerClick
        If Not _isValidToContinue Then Exit Sub

        If _isSeatFirstOrder AndAlso TicketsMustBeSelected() Then
            Response.Redirect(TicketingUrls.GetSelectTicketsUrl(IsPrimaryLanguage))
        End If

        If _concessionSaleSettings.AllowConcessionSales AndAlso _ticketingProcessConcessionItemService.CinemaHasConcessionItemsForSaleForTicketingProcess(_cinema) Then
            Response.Redirect(TicketingUrls.GetSelectConcessionsUrl(IsPrimaryLanguage))
        End If

        ' Pay with points is offered only when that page is enabled, the member has discountable
        ' items and the cinema allows loyalty; a user whose original referrer was that page goes
        ' on to confirm instead.
        If InternetTicketingConfigurationService.DisplayPayWithPointsPage AndAlso MemberHasItemsInOrderToDiscount() AndAlso CinemaAllowsLoyalty() AndAlso Not OrigReferrer.AbsolutePath.ToLower.Contains("/vispaywithpoints.aspx") Then
            Response.Redirect("visPayWithPoints.aspx")
        End If

        Response.Redirect(TicketingUrls.GetConfirmUrl(IsPrimaryLanguage))
    End Sub

    ''' <summary>
    ''' Only the tickets, concessions and confirm steps redirect; any other step leaves the page to
    ''' render normally.
    ''' </summary>
    Private Sub Breadcrumb_Click(sender As Object, e As InternetTicketing.Controls.WebForms.BreadcrumbClickEventArgs) Handles breadcrumbControl.Click
        If Not _isValidToContinue Then Exit Sub

        Select Case e.Step
            Case Breadcrumb.Step.SelectTickets
                Response.Redirect(TicketingUrls.GetSelectTicketsUrl(IsPrimaryLanguage))
            Case Breadcrumb.Step.SelectConcessions
                Response.Redirect(TicketingUrls.GetSelectConcessionsUrl(IsPrimaryLanguage))
            Case Breadcrumb.Step.Confirm
                Response.Redirect(TicketingUrls.GetConfirmUrl(IsPrimaryLanguage))
        End Select
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Reads the SeatsSelected flag of the WebClient session that mobjOrder currently marks as
    ''' current.
    ''' </summary>
    Private Function CheckAllSessionSeatsAllocated() As Boolean
        Dim objSession As WebClient.Session = mobjOrder.Sessions.Session(CInt(mobjOrder.CurrentSessionID))
        Return objSession.SeatsSelected
    End Function

    ''' <summary>
    ''' The WebClient order is looked up by the user's session id, so a blank id is rejected before
    ''' the lookup; anything other than a non-null order with outcome "OK" also throws.
    ''' </summary>
    Private Sub GetOrder()
        Dim sOutcome As String
        Dim sCustomerSessionID As String = UserSessionService.GetUserSessionId()
        If Trim(sCustomerSessionID) = "" Then
            Throw New Exception("Customer ID cannot be resolved, therefore could not make an order for this customer as could not uniquely identify them. This should not happen, potentially someone trying to hack the site, so catch here.")
        End If

        mobjOrder = visUtilities.GetOrder(sCustomerSessionID, sOutcome)
        If mobjOrder Is Nothing OrElse sOutcome <> "OK" Then
            Throw New Exception("Error getting local order.")
        End If
    End Sub

#Region "Loading"

    ''' <summary>
    ''' The query-string cinema id takes priority over the one stored on the order; if neither
    ''' exists, or the repository finds no cinema, the page throws rather than render without a
    ''' cinema.
    ''' </summary>
    Private Function LoadCinema(order As Order) As Cinema
        Dim cinemaId As String
        If Not String.IsNullOrEmpty(RequestCinemaId) Then
            cinemaId = RequestCinemaId
        ElseIf order IsNot Nothing AndAlso Not String.IsNullOrEmpty(order.CinemaId) Then
            cinemaId = order.CinemaId
        Else
            Throw New Exception($"Cannot load seat selection page: No cinema can be loaded based on querystring cinemacode ({RequestCinemaId}) or order cinemaId ({order?.CinemaId})")
        End If

        Dim cinema = _cinemaRepository.GetById(cinemaId)

        If cinema Is Nothing Then
            Throw New Exception($"Cannot load seat selection page: No cinema can be found with id {cinemaId}")
        End If

        Return cinema
    End Function

    ''' <summary>
    ''' For a new session the requested session id is loaded under this cinema; otherwise the
    ''' session currently recorded on the order is reloaded.
    ''' </summary>
    Private Function LoadSession(order As Order, cinema As Cinema) As Session
        Return If(IsNewSession(order), MyBase.LoadSession(cinema.ID, RequestSessionId), MyBase.LoadSession(order.CinemaId, order.CurrentSessionId))
    End Function

    ''' <summary>
    ''' For a new session, the cinema and client fields are filled only when mobjOrder has no cinema
    ''' yet, which is the case for its first session; the session is then added and made current.
    ''' </summary>
    Private Sub SetupOrder(order As WebClient.Order)
        If IsNewSession(_order) Then
            If order.CinemaID = "" Then
                order.CinemaID = _cinema.ID
                order.ClientID = InternetTicketingConfigurationService.ClientId
                order.ClientClass = InternetTicketingConfigurationService.ClientClass
            End If

            order.Sessions.Add(CInt(_session.SessionId))
            order.CurrentSessionID = _session.SessionId
        Else
            ' For an existing session it is only appended to the collection when a current session
            ' is already set and this session is missing, which leaves CurrentSessionID untouched.
            Dim webClientSession As WebClient.Session = mobjOrder.Sessions.Session(CInt(_session.SessionId))
            If (Not String.IsNullOrEmpty(mobjOrder.CurrentSessionID)) AndAlso (webClientSession Is Nothing) Then
                ' We only want to set the current session on webclient side when current is already set
                ' The user can be intending to go straight for seats first and has to start ordering seats.
                ' There was a bug where current session was set as soon as landing on here and this was clobbering requested session ID
                mobjOrder.Sessions.Add(CInt(_session.SessionId))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ticket types are filtered by this site's sales channel and the signed-in member's loyalty
    ''' context; ToList fixes the set so that LoadChildTickets and the lookup below work on the same
    ''' objects.
    ''' </summary>
    Private Sub LoadTicketTypes()
        Dim options As New GetTicketsForSessionOptions With
            {
                .SalesChannelFilter = InternetTicketingConfigurationService.ClientClass,
                .LoyaltyMemberContext = FormsAuthentication.GetLoyaltyMemberContext(UserSessionService.GetUserSessionId())
            }

        _ticketTypesForSession = _ticketDataService.GetTicketsForSession(_session, options).ToList()
        _ticketDataService.LoadChildTickets(_cinema.ID, _session.PriceGroupCode, _ticketTypesForSession)

        ' A session with no sellable tickets sends the user to the no-tickets error page.
        If Not _ticketTypesForSession.Any Then
            NoTicketsAvailableForSessionRedirect()
        End If

        ' Create Lookup for ticket types for programmatically determining if more than one in category
        Dim lookup = _ticketTypesForSession.Where(Function(t) t.ThirdPartyMemberTicketType = ThirdPartyMemberTicketTypes.Undefined).OrderBy(Function(t) t.DisplaySequence).ToLookup(Function(t) t.AreaCategoryCode)
        TicketTypeCount = lookup.ToDictionary(Function(g) g.Key, Function(g) g.Count())
        DefaultTicketTypes = New Dictionary(Of String, SessionTicketType)()

        For Each grouping In lookup
            ' Example: an area whose types are a package at sequence 1 and a standard ticket at
            ' sequence 2 has a count of 2 and defaults to the standard ticket; an area with a
            ' single package ticket defaults to that package.
            If TicketTypeCount(grouping.Key) > 1 Then
                ' Go for default (not a package ticket) first, if no default then go for first in collection                                
                Dim defaultTicketType = grouping.FirstOrDefault(Function(t) Not t.IsPackageTicket)
                DefaultTicketTypes.Add(grouping.Key, If(defaultTicketType, grouping.First()))
            Else
                DefaultTicketTypes.Add(grouping.Key, grouping.First)
            End If
        Next

        ' Replaces the initial IsAllocated with the per-area allocation flags for this session.
        IsAllocated = _sessionAreaCategoryService.GetIsAllocatedByCinemaSession(_session)
    End Sub

    Private Sub NoTicketsAvailableForSessionRedirect()
        RedirectToErrorPage(InternalUrls.ErrorMessage.NoTickets)
    End Sub

#End Region

    Private Sub EnsureSeatsAreAvailableToSelect()
        If Not InternetTicketingConfigurationService.EnableManualSeatSelection Then Throw New Exception("Seat selection is not available.")
        If Not _session.IsAllocatedSeating Then Throw New Exception("Session is not an allocated session.")
    End Sub

    ''' <summary>
    ''' In seat-first mode, a user returning to the page gets the area category of the first ticket
    ''' already on the order for this session preselected; every missing piece leaves
    ''' ActiveAreaCategory unset.
    ''' </summary>
    Private Sub InitAreaCategoryControl()
        If Not _isSeatFirstOrder Then Exit Sub
        If _order Is Nothing Then Exit Sub

        Dim firstTicket = _order.GetTicketsForSession(_session).FirstOrDefault
        If firstTicket Is Nothing Then Exit Sub

        Dim sessionTicketType = _ticketTypesForSession.FirstOrDefault(Function(t) t.TicketTypeCode = firstTicket.TicketTypeCode)
        If sessionTicketType Is Nothing Then Exit Sub
        ActiveAreaCategory = sessionTicketType.AreaCategoryCode
    End Sub

    ''' <summary>
    ''' The countdown starts from the order's last update time plus the configured limit; without an
    ''' order or update time the timer is hidden and the function still returns True.
    ''' </summary>
    Private Function InitCountdownControl() As Boolean
        If _order IsNot Nothing AndAlso _order.LastUpdatedTime.HasValue Then
            Dim timeTracker = New OrderTimeTracker() With
                {
                    .StartTime = _order.LastUpdatedTime.Value,
                    .TimeLimit = InternetTicketingConfigurationService.OrderTimeLimitInSeconds
                }

            countdownTimer.OrderTimeTracker = timeTracker
            countdownTimer.TimeoutUrl = TicketingUrls.GetTimeoutUrl(TimeoutPageModes.SessionCompleted, IsPrimaryLanguage, "")
            If Not timeTracker.HasTimeLeft Then Return False
        Else
            countdownTimer.Visible = False
        End If

        Return True
    End Function

    Private Sub SetupSessionOverviewControl()
        SessionOverviewControl.Cinema = _cinema
        SessionOverviewControl.Session = _session
        SessionOverviewControl.ScheduledFilm = _scheduledFilm
        SessionOverviewControl.Formatter = _formattingService
        SessionOverviewControl.IsPrimaryLanguage = IsPrimaryLanguage
    End Sub

    Private Sub InitSignInControl()
        SignInWidget.Order = _order
    End Sub

    ''' <summary>
    ''' In seat-first mode the cart shows the session title but hides tickets, since the final
    ''' ticket types may not be chosen yet.
    ''' </summary>
    Private Sub InitCart()
        If Not InternetTicketingConfigurationService.ShowSessionDetailsOnSeatSelection Then
            cartControl.Visible = False
            Exit Sub
        End If

        If _isSeatFirstOrder Then
            cartControl.CurrentSessionName = _scheduledFilm.GetDisplayTitle.GetTranslation(IsPrimaryLanguage)
            cartControl.CurrentSession = _session
            cartControl.HideTickets = True
        End If

        cartControl.Order = _order
    End Sub

    ''' <summary>
    ''' ShowWheelchairSeats is the inverse of DisplayWheelchairSeatsAsSold: when wheelchair seats
    ''' are drawn as sold they are not shown as selectable.
    ''' </summary>
    Private Sub LoadSettings()
        ShowSofaSeats = SeatingSettings.DisplaySofaSeats
        ShowPlaceholderSeats = InternetTicketingConfigurationService.DisplayPlaceholderSeats
        ShowWheelchairSeats = Not _webSeatingSettings.DisplayWheelchairSeatsAsSold
        ShowHouseSeats = InternetTicketingConfigurationService.ShowHouseSeats
        _isSeatFirstOrder = InternetTicketingConfigurationService.EnableSeatFirstOrdering
    End Sub

    Private Sub InitBreadcrumbControl()
        Dim breadcrumbOptions = UIUtilities.GetBreadcrumbOptions(_cinema, IsPrimaryLanguage)

        If _isSeatFirstOrder Then
            ' HasSelectedAllSeats is read null-safely here; True enables forward navigation, while
            ' False or a missing order or session (Nothing) disables it.
            breadcrumbOptions.DisableForwardNavigation = If(_order?.CurrentSession?.HasSelectedAllSeats, False, True)
        Else
            breadcrumbOptions.DisableForwardNavigation = Not _order.CurrentSession.HasSelectedAllSeats
        End If

        breadcrumbControl.Breadcrumb = New Breadcrumb(Breadcrumb.Step.SelectSeats, breadcrumbOptions)
    End Sub

    ''' <summary>
    ''' The result is memoised for the request because the WebClient call fills two lists. AndAlso
    ''' binds tighter than OrElse, so the test is true when either list is non-null and non-empty.
    ''' </summary>
    Private Function MemberHasItemsInOrderToDiscount() As Boolean
        If Not m_dictPageCache.ContainsKey("MemberHasItemsInOrderToDiscount") Then
            Dim alTicketItems As ArrayList, alConcessionItems As ArrayList
            If mobjOrder.ItemsAvailableForLtyPointsDiscountPayment(alConcessionItems, alTicketItems) Then
                If alConcessionItems IsNot Nothing AndAlso alConcessionItems.Count > 0 OrElse _
                    alTicketItems IsNot Nothing AndAlso alTicketItems.Count > 0 Then
                    m_dictPageCache.Add("MemberHasItemsInOrderToDiscount", True)
                    Return True
                End If
            End If
            m_dictPageCache.Add("MemberHasItemsInOrderToDiscount", False)
        End If
        Return DirectCast(m_dictPageCache.Item("MemberHasItemsInOrderToDiscount"), Boolean)
    End Function

    ''' <summary>
    ''' The loyalty flag is cached application-wide per cinema id with a 30-minute sliding expiry;
    ''' the data services object is disposed in Finally even when the lookup throws.
    ''' </summary>
    Private Function CinemaAllowsLoyalty() As Boolean
        Dim sCacheKey As String = String.Format("CinemaAllowsLoyalty_{0}", mobjOrder.CinemaID)
        Dim bCinemaAllowsLoyalty As Boolean

        If Cache(sCacheKey) IsNot Nothing Then
            bCinemaAllowsLoyalty = CBool(Cache(sCacheKey))
        Else ' Check and cache result for 30mins
            Dim dsData = visUtilities.GetDataServices
            Try
                bCinemaAllowsLoyalty = dsData.IsCinemaLoyaltyEnabled(mobjOrder.CinemaID)
            Finally
                dsData.Dispose()
            End Try
            Cache.Insert(sCacheKey, bCinemaAllowsLoyalty, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(30))
        End If
        Return bCinemaAllowsLoyalty
    End Function


    ''' <summary>
    ''' A cinema with sofa display switched off overrides the configuration, hiding both sofa and
    ''' placeholder seats.
    ''' </summary>
    Private Sub UpdateSeatDisplaySettings(cinema As Cinema)
        If cinema.DisplaySofaSeats = False Then
            Me.ShowPlaceholderSeats = False
            Me.ShowSofaSeats = False
        End If
    End Sub

    ''' <summary>
    ''' Priority seats are requested from the layout whenever either placeholder or sofa seats are
    ''' displayed.
    ''' </summary>
    Private Function IncludePrioritySeats() As Boolean
        If Me.ShowPlaceholderSeats OrElse Me.ShowSofaSeats Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Builds the seating model for the session and configures the seat plan control; any failure
    ''' hides the plan and sets ErrorMessage instead of propagating.
    ''' </summary>
    Private Sub InitSeatingControl()
        Dim objSession As WebClient.Session = mobjOrder.Sessions.Session(CInt(_session.SessionId))
        Dim ensureAreaHasTicket As Boolean = InternetTicketingConfigurationService.OnlyDisplayAreasWithTickets

        ' In seat-first mode areas are kept even without tickets, because area validity is decided
        ' below from the default ticket types.
        If _isSeatFirstOrder Then ensureAreaHasTicket = False
        Try
            Dim initData As visSeatingData.Theatre = objSession.GetSeatingModel(New Vista.Connect.WebClient.Services.Requests.GetLayoutDataRequest(False,
                                                                                                                                                  True,
                                                                                                                                                  IncludePrioritySeats(),
                                                                                                                                                  ensureAreaHasTicket,
                                                                                                                                                  InternetTicketingConfigurationService.IncludeSeatName,
                                                                                                                                                  _isSeatFirstOrder,
                                                                                                                                                  True))
            If _isSeatFirstOrder Then
                ' We load default ticket into each area if it is present, thus if it is a package ticket
                ' we mark that area as AllSeatsAllocated and set the correct number of seats to allocate.
                For Each kv In initData.AreaCategories.Values
                    ' Each area starts with one seat to allocate, goes to zero when it has no
                    ' default ticket, and for an allocated package ticket is also checked against
                    ' the seat group sizes in its layout.
                    Dim defaultTicket = DefaultTicketTypes.GetValueOrDefault(kv.AreaCategoryCode)
                    kv.SeatsToAllocate = 1
                    If defaultTicket Is Nothing Then
                        ' If no default ticket, ensure we do not show any seats for this area
                        kv.SeatsToAllocate = 0
                    ElseIf IsAllocated(kv.AreaCategoryCode) AndAlso defaultTicket.IsPackageTicket Then
                        ' We alter initData so that we know when all of the seats for this area have been selected
                        ' in seat first ordering mode
                        Dim possibleSeatCounts As HashSet(Of Integer)
                        If ShowSofaSeats Then
                            ' With sofas shown, the possible counts are the sizes of every seat
                            ' group in the area, and a seat outside a group counts as 1.
                            possibleSeatCounts = New HashSet(Of Integer)(From area In kv.Areas
                                                                         From row In area.Rows
                                                                         From seat In row.Seats
                                                                         Where seat IsNot Nothing
                                                                         Let seatsInGroup = seat.SeatsInGroup
                                                                         Select If(seatsInGroup IsNot Nothing, seatsInGroup.Cast(Of Object)().Count(), 1))
                        Else
                            possibleSeatCounts = New HashSet(Of Integer)() From {1}
                        End If

                        ' The area is disabled when no group size divides the package's SeatCount.
                        ' Example: SeatCount 3 with groups {2} gives 3 Mod 2 = 1, so the area is
                        ' disabled; adding single seats, {1, 2}, keeps it. With sofas hidden the
                        ' set is {1}, which always divides.
                        If possibleSeatCounts.All(Function(s) defaultTicket.SeatCount Mod s <> 0) Then kv.SeatsToAllocate = 0
                        ' The hidden field takes the seat count of each multi-seat package area in
                        ' turn, so the last such area processed sets the final value.
                        If defaultTicket.SeatCount > 1 Then txtSeatFirstSeatCount.Value = defaultTicket.SeatCount.ToString
                    End If
                Next

                ' Die if NOT any allocated area has tickets
                If initData.AreaCategories.Values.All(Function(a) a.SeatsToAllocate = 0) Then
                    ' When every area has zero seats to allocate, nothing can be bought, so the
                    ' user is sent to the no-tickets error page.
                    _logger.LogMessage($"No tickets are valid for session {_session.SessionId} at cinema {_cinema.ID}.")
                    RedirectToErrorPage(InternalUrls.ErrorMessage.NoTickets)
                End If

                ' Get all the valid areacategory IDs for this session - effectivey any areacategory from which we have tickets available
                Dim acIds = New HashSet(Of String)(From kv In initData.AreaCategories Where kv.Value.SeatsToAllocate > 0 Select kv.Key)
                ' Then set the area category filter for the seating control to only fetch seats of this area category.
                AreaCategories = _areaCategoryRepository.GetByCinema(_cinema.ID).Where(Function(c) acIds.Contains(c.ID)).ToList
                objSeatPlan.MaxTickets = InternetTicketingConfigurationService.MaxTicketsPerOrder
            End If

            objSeatPlan.SeatDataModel = initData
            objSeatPlan.CinemaSofaEnabled = If(Me.ShowSofaSeats, visWebSeatingControl.SeatingControl.YesOrNo.Yes, visWebSeatingControl.SeatingControl.YesOrNo.No)
            objSeatPlan.ImageStore = "./Images/Seating/"
            objSeatPlan.ImageFormat = "png"
            objSeatPlan.RowDescriptionWidth = 15

            Dim imageSizes = InternetTicketingConfigurationService.ImageSizes
            If String.IsNullOrEmpty(imageSizes) Then
                objSeatPlan.SeatImageSizes = New Integer() {25}
            Else
                ' The configured sizes are "|"-separated integers, and empty entries are dropped;
                ' a non-numeric entry throws and is handled by the general Catch, which hides the
                ' seat plan.
                objSeatPlan.SeatImageSizes = (From size In imageSizes.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                              Select Integer.Parse(size)).ToArray()
            End If

            ' Only the exact string "Continuous" selects continuous movement; any other value
            ' gives same-row adjacent movement.
            If _webSeatingSettings.SeatSelectionMode = "Continuous" Then
                objSeatPlan.SeatMovementType = visWebSeatingControl.SeatingControl.SeatMovementTypeEnum.Continuous
            Else
                objSeatPlan.SeatMovementType = visWebSeatingControl.SeatingControl.SeatMovementTypeEnum.SameRowAdjacent
            End If

            objSeatPlan.WheelChairSelected = Localisation.SelectSeats.ValidationWheelchair
            objSeatPlan.InvalidSeatSelectedMsg = Localisation.SelectSeats.ValidationInvalidSeat
            objSeatPlan.InvalidAreaSelectedMsg = Localisation.SelectSeats.ValidationInvalidArea
            objSeatPlan.PartiallySelectedSofaMsg = Localisation.SelectSeats.ValidationFillSofa

            'Needed to hack this, as I cant find config to describe which set, so that external integrators can
            'choose their preferred setting.
            Dim specialSeatsFollowLogic As Boolean = (visUtilities.Nz(System.Configuration.ConfigurationManager.AppSettings("specialSeatsFollowLogic"), "N").ToString.ToUpper = "Y")

            'Added to implement global client business rules with regards to partial coule and seat gaps.
            objSeatPlan.AllowSingleSeatBetweenSeats = InternetTicketingConfigurationService.AllowSeatGapBetweenChosenSeats
            objSeatPlan.AllowSingleSeatBetweenSeatsMsg = Localisation.SelectSeats.ValidationSingleGap
            objSeatPlan.AllowSingleSeatGapFromAisle = InternetTicketingConfigurationService.AllowSeatGapBetweenChosenSeatsAndEndOfRow
            objSeatPlan.AllowSingleSeatGapFromAisleMsg = Localisation.SelectSeats.ValidationSingleGap
            objSeatPlan.AllowSingleSeatGapFromSoldSeats = InternetTicketingConfigurationService.AllowSeatGapBetweenSoldAndChosenSeats
            objSeatPlan.AllowSingleSeatGapFromSoldSeatsMsg = Localisation.SelectSeats.ValidationSingleGapSold
            objSeatPlan.SpecialSeatsFollowLogic = specialSeatsFollowLogic
            objSeatPlan.ShowWheelchairSeats = Not _webSeatingSettings.DisplayWheelchairSeatsAsSold
            objSeatPlan.AllowWheelchairSeatPurchase = _webSeatingSettings.AllowWheelchairSeatPurchase
            objSeatPlan.RequireWheelchairToPurchaseCompanionSeat = Not _webSeatingSettings.AllowPurchaseOfCompanionSeatWithoutWheelchairSeat
            objSeatPlan.WarnCompanionSeatWithoutWheelchairSeat = _webSeatingSettings.WarnWhenPurchasingCompanionSeatWithoutWheelchairSeat
            objSeatPlan.RequireWheelchairToPurchaseCompanionSeatMsg = Localisation.SelectSeats.ValidationRequireWheelchairToBuyCompanionSeat
            objSeatPlan.WarnCompanionSeatsRemovedWithWheelchairMsg = Localisation.SelectSeats.WarnCompanionSeatsRemovedWithWheelchair
            objSeatPlan.WarnCompanionSeatWithoutWheelchairSeatMsg = Localisation.SelectSeats.WarnWhenPurchasingCompanionSeatWithoutWheelchairSeat
            objSeatPlan.CreateLegacyCompanionSeats = _webSeatingSettings.CreateLegacyCompanionSeats
            objSeatPlan.MsgIncorrectNumOfSeatsSelected = Localisation.SelectSeats.ValidationNumberOfSeats
            objSeatPlan.ValidationMultipleNumberOfSeats = Localisation.SelectSeats.ValidationMultipleNumberOfSeats
            objSeatPlan.AllSeatsAllocatedMsg = Localisation.SelectSeats.ValidationAllSeatsChosen
            objSeatPlan.UnallocatedAreaSelected = Localisation.SelectSeats.ValidationUnallocatedArea
            objSeatPlan.SinglePartiallyFilledSofa = Localisation.SelectSeats.ValidationSinglePartiallyFilledSofa
            ' Outside seat-first mode AreaCategories is still the empty list from the constructor,
            ' so this map is empty.
            objSeatPlan.AreaCategoryNames = AreaCategories.ToDictionary(Function(a) a.ID, Function(a) a.GetDescription().GetTranslation(IsPrimaryLanguage))
            objSeatPlan.ChangeAreaGeneric = Localisation.SelectSeats.ValidationChangeAreaGeneric
            objSeatPlan.ChangeAreaSpecific = Localisation.SelectSeats.ValidationChangeAreaSpecific
            objSeatPlan.ShowHouseSeats = InternetTicketingConfigurationService.ShowHouseSeats
            objSeatPlan.ShowPlaceholderSeats = Me.ShowPlaceholderSeats
            objSeatPlan.IncludeSeatName = InternetTicketingConfigurationService.IncludeSeatName
            objSeatPlan.IncludeRowDescription = InternetTicketingConfigurationService.IncludeRowDescription
            objSeatPlan.ShowPlaceHolderSeatsStatus = _webSeatingSettings.ShowPlaceHolderSeatStatus

            'When targeting different session the valid area categories change as it is dependent upon the allocated status
            'of the package ticket booked in the target session, thus post restart of the seating application, the partial
            'sofa selection settings revert to the current sessions area allocation status, not the target session.
            If _isSeatFirstOrder AndAlso DefaultTicketTypes.Values.Any(Function(t) t.IsPackageTicket = True) Then
                'Hide the partial sofa section - application will default to fully selected sofas
                objSeatPlan.AllowPartSelectionUnusedSofas = False
                objSeatPlan.AllowPartSelectionUsedSofas = False
            Else
                objSeatPlan.AllowPartSelectionUnusedSofas = InternetTicketingConfigurationService.AllowPartSeatSelectionForUnusedSofas
                objSeatPlan.AllowPartSelectionUsedSofas = InternetTicketingConfigurationService.AllowPartSeatSelectionForUsedSofas
            End If
            objSeatPlan.SeatFirstOrder = _isSeatFirstOrder
        Catch ex As visVSSProxy.SessionSoldOutException
            ' Someone has bought the last ticket.  Show a friendly message.
            HideAllSeatViews = True
            ' A sold-out session hides every seat view and shows the no-tickets message rather
            ' than an error.
            objSeatPlan.Visible = False
            ErrorMessage = Localisation.ErrorPage.NoTickets
        Catch ex As Exception
            _logger.LogMessage(ex.Message)
            ' Other failures are logged by message only, and the generic seat loading error is
            ' shown.
            objSeatPlan.Visible = False

            ErrorMessage = Localisation.SelectSeats.ErrorGettingSeats
        End Try
    End Sub

#Region "OrderPage members"

    Protected Overrides Function GetPagePath() As String
        'This path is used in the OrderPage master AddPathToSession method to add order paths, this enables
        'when the order result is successful the page flaw returned to previous order path and previous page back button
        'will work

        Return "visSelectSeats.aspx"
    End Function

#End Region

#End Region

#Region "Seat Ordering"

    ''' <summary>
    ''' Produces log lines such as "visSelectSeats (OrderSeats): message"; the method part is left
    ''' out when no name is given.
    ''' </summary>
    Private Sub LogError(message As String, Optional methodName As String = Nothing)
        _logger.LogMessage($"{NameOf(visSelectSeats)}{If(methodName IsNot Nothing, " (" & methodName & ")", "")}: {message}")
    End Sub

    ''' <summary>
    ''' Stores the seat selection flag as "Y" or "N" on the WebClient session, persists mobjOrder,
    ''' then reloads _order and updates the tracker so both order views and the page timestamp
    ''' agree.
    ''' </summary>
    Private Sub PersistSeatSelectionStatus(sessionId As Integer, seatsSelected As Boolean)
        Dim webClientSession = GetWebClientSession(sessionId)
        webClientSession.SeatSelectionDone = IIf(seatsSelected, "Y", "N").ToString

        Dim result As String
        If (Not mobjOrder.PersistOrder(result)) Then
            Throw New Exception("Error persisting order. Outcome: " & result)
        End If

        _order = LoadInProgressOrder()

        _orderVersionTracker.SetClientOrderLastUpdatedTime(_order.LastUpdatedTime)
    End Sub

    ''' <summary>
    ''' Throws rather than returning Nothing, so callers can use the session directly.
    ''' </summary>
    Private Function GetWebClientSession(sessionId As Integer) As WebClient.Session
        Dim webClientSession = mobjOrder.Sessions.Session(sessionId)
        If webClientSession Is Nothing Then Throw New Exception($"Session does not exist in the sessions collection for the current web client order. SessionId: {sessionId}")

        Return webClientSession
    End Function

    ''' <summary>
    ''' Acts only when seats are selected but not yet ordered: the reservation is released through
    ''' ReserveSeats with no seat data, the tickets added for the session are removed, and the
    ''' session is marked unselected. If the release is not valid, nothing further is changed.
    ''' </summary>
    Private Sub ClearExisitngSeatReservationsForSession()
        Dim webClientSession = GetWebClientSession(CInt(_session.SessionId))

        ' We don't need to do this if the seats are already ordered or have not been selected
        If webClientSession.SeatsSelected AndAlso Not webClientSession.SeatsOrdered Then
            ' Unselect all seats
            If String.IsNullOrEmpty(mobjOrder.TransIdTemp) Then
                ' This is a programming error - you can't remove seats from an order without a transaction id
                Throw New Exception("A temporary transaction id must be set if seats are selected.")
            End If

            ' We deselect the seats re-select below. This required because the seats have to be deselected the first time to ensure we have a clean state.
            'We should do the tidy up of newly added tickets. This pattern is used elsewhere for the standard order journey
            Dim reserveSeatsStatus = _orderTicketDomainService.ReserveSeats(mobjOrder.TransIdTemp, _cinema, _session, Nothing, True)
            If reserveSeatsStatus.IsValid Then
                ' Need to also remove all the existing tickets from the order
                _orderTicketDomainService.WebClientOrder = mobjOrder
                _orderTicketDomainService.RemoveNewTicketsFromOrder(CInt(_session.SessionId))
                PersistSeatSelectionStatus(CInt(_session.SessionId), False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Seat-first reservation: it builds ticket data for the chosen area, clears any earlier
    ''' unordered selection, adds the tickets to mobjOrder, ensures a temporary transaction exists,
    ''' and then reserves the physical seats.
    ''' </summary>
    Private Function ReserveSeats() As Boolean
        Dim sSeatData = txtSeatInfo.Value & "|"
        _orderTicketDomainService.WebClientOrder = mobjOrder

        Dim ticketData = GetTicketDataForSeatFirstOrder(sSeatData)
        Dim clientSession = GetWebClientSession(CInt(_session.SessionId))

        ' Seats that are both selected and ordered mark this as an expansion of an existing group
        ' ticket arrangement, and no clearing happens in that case.
        Dim isExpandGroupTicketArrangement = clientSession.SeatsSelected AndAlso clientSession.SeatsOrdered

        ' Reset any reservations from previous selections
        If clientSession.SeatsSelected AndAlso Not clientSession.SeatsOrdered Then
            ClearExisitngSeatReservationsForSession()
        End If

        _orderTicketDomainService.AddTicketsToOrder(New List(Of WebClient.TicketData) From {ticketData}, CInt(_session.SessionId), _cinema.ID, mobjOrder, isExpandGroupTicketArrangement)

        ' If you are reserving a seat on the page then you must have a temporary transaction id
        If String.IsNullOrEmpty(mobjOrder.TransIdTemp) Then
            ' Only start this transaction once - not sure why.  Is this so that seats are under one id?
            mobjOrder.SetTempTransId(_orderTicketDomainService.StartNewSalesServerTransaction(_cinema))
        End If

        ' Only reserve the physical seats if the area category is an allocated one
        If Not IsAllocated(AreaCategoryCode) Then
            ' Unallocated areas have no physical seats to hold, so adding the ticket and
            ' persisting the status counts as success.
            PersistSeatSelectionStatus(CInt(_session.SessionId), True)
            Return True
        End If

        ' Seats are reserved under the temporary transaction id set above, so repeated
        ' reservations on this order share one transaction.
        Dim reservationStatus = _orderTicketDomainService.ReserveSeats(mobjOrder.TransIdTemp, _cinema, _session, sSeatData, False)
        If reservationStatus.IsValid Then
            PersistSeatSelectionStatus(CInt(_session.SessionId), True)
            Return True
        End If

        ' Any errors in making the reservation and we need to remove them from the order
        _orderTicketDomainService.RemoveNewTicketsFromOrder(CInt(_session.SessionId))

        ' Only a seat allocation failure sets a specific message; on any failure Page_Load falls
        ' through and shows the seat plan again.
        If reservationStatus.ValidationError.UnableToAllocateSeats Then
            ErrorMessage = Localisation.SelectSeats.ErrorSeatsNotAvailableForReservation
        End If

        Return False
    End Function

    ''' <summary>
    ''' The area's default ticket type is mapped to ticket data; for allocated areas the quantity
    ''' comes from the leading seat count in the seat data, divided by the ticket's seat count.
    ''' </summary>
    Private Function GetTicketDataForSeatFirstOrder(seatData As String) As WebClient.TicketData
        Dim ticketData = _orderTicketDomainService.MapTicketTypeToTicketData(DefaultTicketTypes.Item(AreaCategoryCode))
        If IsAllocated(AreaCategoryCode) Then
            ' In an allocated area, we need to parse the seat information.
            ' This will tell us the number of seats AND the number of tickets needed
            Dim arrSeats() As String = seatData.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)

            If arrSeats.Length = 0 Then Throw New Exception("Seat data must be supplied.")
            ' The first "|"-separated field is the seat count. Example: "4|..." with a package
            ' SeatCount of 2 gives Qty 4 \ 2 = 2, and with a standard SeatCount of 1 gives Qty 4.
            Dim seatCount = CInt(arrSeats(0))
            If seatCount = 0 Then Throw New Exception("At least one seat must be selected.")
            ticketData.Qty = seatCount \ DefaultTicketTypes.Item(AreaCategoryCode).SeatCount
            ticketData.IsSeatAllocationOn = True
        Else
            ' In a non-allocated area, we only want to order one ticket as we cannot select seats
            ticketData.Qty = 1
            ticketData.IsSeatAllocationOn = False
        End If

        Return ticketData
    End Function

    ''' <summary>
    ''' Re-fetches mobjOrder because ReserveSeats has just persisted it, then asks the domain
    ''' service to order the default ticket for this session.
    ''' </summary>
    Private Sub OrderTickets()
        Dim sSeatData = txtSeatInfo.Value & "|"
        GetOrder()

        _orderTicketDomainService.WebClientOrder = mobjOrder
        Dim ticketData = GetTicketDataForSeatFirstOrder(sSeatData)
        Dim hasOrderedSeats As Boolean = False
        Dim hasOrderedTickets As Boolean = False

        'Find the summary object for the first session within it.
        Dim SessionOrderSummary = _order.Sessions.FirstOrDefault(Function(os) os.Id = CInt(_session.SessionId))
        ' All seats selected with some already ordered sets hasOrderedSeats; all seats selected
        ' with none ordered sets hasOrderedTickets; otherwise both stay False.
        If SessionOrderSummary.HasSelectedAllSeats AndAlso SessionOrderSummary.HasOrderedAnySeats Then hasOrderedSeats = True
        If SessionOrderSummary.HasSelectedAllSeats AndAlso Not SessionOrderSummary.HasOrderedAnySeats Then hasOrderedTickets = True

        Dim userSessionId As String = UserSessionService.GetUserSessionId()
        Dim loyaltyMemberContext As Vista.Connect.Loyalty.ILoyaltyMemberContext = FormsAuthentication.GetLoyaltyMemberContext(userSessionId)

        ' Same as above, we are trying to persuade this order to proceed with new data
        Dim orderTicketsStatus = _orderTicketDomainService.OrderTickets(_order, New List(Of WebClient.TicketData) From {ticketData}, _session, loyaltyMemberContext, _orderVersionTracker, _cinema, hasOrderedSeats, hasOrderedTickets)
        ' A failed order throws, leaving error handling to the surrounding page pipeline.
        If Not orderTicketsStatus.IsValid Then
            ' The order did not proceed as expected, so we need to tell the user.  
            ' From this point, the user needs a Retry or Home button.
            ' Retry should explicitly reload the page
            Throw New Exception("Error ordering tickets at cinema.")
        End If
    End Sub

    ''' <summary>
    ''' Returns False only for an allocated area with at most one ticket type. Example: one
    ''' allocated type goes straight to OrderTickets, while three types, or any unallocated area,
    ''' send the user to the ticket selection page.
    ''' </summary>
    Private Function TicketsMustBeSelected() As Boolean
        ' If it is a direct sale and more than one ticket type from which to choose then we show the select tickets page        
        If TicketTypeCount(AreaCategoryCode) <= 1 AndAlso IsAllocated(AreaCategoryCode) Then Return False
        Return True
    End Function

#End Region

    ''' <summary>
    ''' PreRender runs after the click handlers, so the panel is hidden in login-required mode
    ''' whatever happened earlier in the request.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        SelectSeatsPanel.Visible = Not IsInLoginRequiredMode
    End Sub
End Class
