' Lets a customer choose concessions for the current session of an in-progress order, and saves
' the choice when they move on. Page_Load loads two views of the same order: the web client order
' (promotion code, last-updated time, cinema ID) and the domain order (sessions and concessions).
' It then fetches and filters the items, applies promotions, and on postback replaces the
' session's concessions with the posted quantities. Next, it validates the order and builds
' PageData for the markup. The click handlers later save through OrderConcessions, which refuses
' while _hasValidationError is set. The shared AddPromotionCode web method works outside the page
' lifecycle: it loads the order itself, attaches or clears a promotion code, and persists it.
Imports System.Linq
Imports System.Web
Imports System.Web.Services
Imports InternetTicketing.Controls.WebForms
Imports InternetTicketing.Domain
Imports Vista.Connect.Services
Imports Vista.Connect
Imports Ninject

Partial Public Class visSelectConcessions
    Inherits OrderPage

    ''' <summary>
    ''' Prefix for every log line, giving messages such as "visSelectConcessions (GetOrder): ...".
    ''' </summary>
    Private Const ClassName As String = "visSelectConcessions"

    ''' <summary>
    ''' View model for one row in the markup. Key doubles as the posted form field name that
    ''' GetSelectedConcessions reads back by prefix.
    ''' </summary>
    Protected Class Item

        Public Const KeyPrefix As String = "item-"
        Public Const RecognitionPrefix As String = "recognition-"

        Public Property Id As String
        Public Property RecognitionId As Integer?

        Public ReadOnly Property Key As String
            Get
                ' Id "123" with no recognition gives "item-123". With RecognitionId 7 it gives
                ' "recognition-123-7". The part after the prefix, "123-7", has the same shape as
                ' the keys GetSelectedConcessions builds for recognition items.
                If RecognitionId Is Nothing Then
                    Return KeyPrefix & Id
                Else
                    Return RecognitionPrefix & Id & "-" & RecognitionId.Value
                End If
            End Get
        End Property

        Public Property Description As String
        Public Property ExtendedDescription As String
        Public Property PriceInCents As Integer
        Public Property PromotionPrice As Integer?
        Public Property PromotionText As String

        Public ReadOnly Property HasPromotionApplied() As Boolean
            Get
                ' A promotion price equal to the normal price does not count. PromotionPrice 500
                ' with PriceInCents 500 gives False.
                Return PromotionPrice.HasValue AndAlso PromotionPrice.GetValueOrDefault() <> PriceInCents
            End Get
        End Property

        Public Property OriginalDisplayPrice As String
        Public Property PromotionDisplayPrice As String
        Public Property PromotionActivationCode As String

        ''' <summary>
        ''' True for any activation code, even when GetPromotionPrice left the price unchanged.
        ''' </summary>
        Public ReadOnly Property HasPromotionCodeApplied() As Boolean
            Get
                Return Not String.IsNullOrEmpty(PromotionActivationCode)
            End Get
        End Property

        ''' <summary>
        ''' LoadConcessionsForDisplay sets this to the same configured limit for every item.
        ''' </summary>
        Public Property MaxQuantity As Integer
        Public Property Quantity As Integer
        Public Property IsUnavailable As Boolean
        Public Property ImageUri As String

    End Class

    ''' <summary>
    ''' Groups items that share a TabId. For Id 3, Key is "tab-3".
    ''' </summary>
    Protected Class Tab

        Public ReadOnly Id As Integer
        Public ReadOnly Name As String

        Public Sub New(ByVal id As Integer, ByVal name As String)
            Me.Id = id
            Me.Name = name
        End Sub

        Public ReadOnly Property Key As String
            Get
                Return "tab-" & Id
            End Get
        End Property
        Public ReadOnly Items As New List(Of Item)

    End Class

    ''' <summary>
    ''' Everything the markup reads. DisplayConcessions starts True and is cleared only when there
    ''' is nothing to show. ErrorMessage keeps the last writer. The writers run in this order:
    ''' loading errors, then unknown posted items, then member-only items, then the quantity or
    ''' value limits in Page_Load, so a later message replaces an earlier one.
    ''' </summary>
    Protected Class Data
        Public Tabs As New List(Of Tab)
        Public DisplayConcessions As Boolean = True
        Public DisplayPromotionHeader As Boolean
        Public PromotionCodeEntered As Boolean
        Public ErrorMessage As String
    End Class

    Protected PageData As New Data

    ''' <summary>
    ''' Web client order; Page_Load loads it on every request alongside the domain order in _order.
    ''' </summary>
    Private mobjOrder As Vista.Connect.WebClient.Order
    Private ReadOnly _dataServices As Vista.Connect.WebClient.DataServices
    Private ReadOnly _formattingService As Vista.Connect.Services.IFormattingService
    Private ReadOnly _orderService As InternetTicketing.Domain.Services.OrderService
    Private ReadOnly _cinemaService As Vista.Connect.Services.ICinemaService
    Private ReadOnly _orderConcessionService As IOrderConcessionService
    Private ReadOnly _orderValidationService As IOrderValidationService
    Private ReadOnly _ticketingProcessConcessionItemService As ITicketingProcessConcessionItemService
    Private ReadOnly _configurationService As IConfigurationService
    Private ReadOnly _sessionRepository As Vista.Connect.Repositories.ISessionRepository
    Private ReadOnly _concessionPromotionService As IConcessionPromotionService
    Private ReadOnly _currentSessionQueryService As InternetTicketing.Domain.Services.ICurrentSessionQueryService
    Private ReadOnly _logger As Vista.Web.ILogger


    ''' <summary>
    ''' Set while Page_Load examines a postback. Web Forms raises Load before control click events,
    ''' so an error found here stops OrderConcessions from saving in the same request.
    ''' </summary>
    Private _hasValidationError As Boolean
    Private _userLoggedIn As Boolean
    Private _order As Vista.Connect.Order
    Private _session As Vista.Connect.Session
    Private _cinema As Vista.Connect.Cinema
    Private _scheduledFilm As Vista.Connect.ScheduledFilm
    Private _orderVersionTracker As IClientOrderVersionTracker

    ''' <summary>
    ''' Dependencies come from the Ninject kernel because ASP.NET creates the page with this
    ''' parameterless constructor. _dataServices is created here and disposed in the Unload handler.
    ''' </summary>
    Public Sub New()
        _configurationService = Vista.Web.DependencyModule.Kernel.Get(Of IConfigurationService)()
        _formattingService = Vista.Web.DependencyModule.Kernel.Get(Of IFormattingService)()
        _dataServices = visUtilities.GetDataServices()
        _orderService = Vista.Web.DependencyModule.Kernel.Get(Of InternetTicketing.Domain.Services.OrderService)()
        _orderValidationService = Vista.Web.DependencyModule.Kernel.Get(Of IOrderValidationService)()
        _orderConcessionService = Vista.Web.DependencyModule.Kernel.Get(Of IOrderConcessionService)()
        _ticketingProcessConcessionItemService = Vista.Web.DependencyModule.Kernel.Get(Of ITicketingProcessConcessionItemService)()
        _cinemaService = Vista.Web.DependencyModule.Kernel.Get(Of ICinemaService)()
        _sessionRepository = Vista.Web.DependencyModule.Kernel.Get(Of Vista.Connect.Repositories.ISessionRepository)()
        _logger = Vista.Web.DependencyModule.Kernel.Get(Of Vista.Web.ILogger)()
        _concessionPromotionService = Vista.Web.DependencyModule.Kernel.Get(Of IConcessionPromotionService)()
        _currentSessionQueryService = Vista.Web.DependencyModule.Kernel.Get(Of InternetTicketing.Domain.Services.ICurrentSessionQueryService)()
    End Sub

    ''' <inheritdoc />
    Protected Overrides Function GetPagePath() As String
        Return "visSelectConcessions.aspx"
    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A missing current user counts as not logged in.
        _userLoggedIn = If(FormsAuthentication.CurrentUser Is Nothing, False, FormsAuthentication.CurrentUser.IsAuthenticated)
        mobjOrder = LoadWebClientOrder()
        _order = LoadInProgressOrder()

        ' The one-argument Response.Redirect ends the response, so nothing below runs without an
        ' order.
        If _order Is Nothing Then
            Response.Redirect(InternetTicketing.Infrastructure.Routing.TicketingUrls.GetOrderCartUrl(InternetTicketing.Infrastructure.Routing.OrderCartMessageModes.OrderNotFound, IsPrimaryLanguage))
        End If

        _cinema = _currentSessionQueryService.GetCurrentCinema(_order, RequestCinemaId)
        _session = _sessionRepository.GetSessionForCinema(CStr(_order.CurrentSessionId), _order.CinemaId)
        _scheduledFilm = _currentSessionQueryService.GetCurrentFilm(_cinema.Id, _session.ScheduledFilmId)
        ' The tracker is bound to the hidden field txtDateOrderChanged and is passed to both the
        ' edit check and validation.
        _orderVersionTracker = New WebFormsOrderVersionTracker(_order, txtDateOrderChanged, Me)

        EnsureOrderIsOkToEdit(_order, _session, _orderVersionTracker)

        Dim items As List(Of ConcessionItem) = GetConcessionItems()
        If items IsNot Nothing Then
            ' Member promotions are applied only when promotion codes are disabled. Code
            ' promotions are applied in GetConcessionItems only when codes are enabled, so at most
            ' one kind reaches the items in a request.
            If Not InternetTicketingConfigurationService.AllowPromotionCodes AndAlso _order.HasLoggedInAsLoyaltyMember Then
                _concessionPromotionService.ApplyPromotionsToConcessions(items,
                                                                         _order.LoyaltyMember,
                                                                         _order.CinemaId,
                                                                         _order.CurrentSessionId.ToString())
            End If

            ' On postback the session's concessions are rebuilt from the form. Any item not posted
            ' with a positive quantity is dropped. This change is only in memory until
            ' OrderConcessions saves it, and it happens before validation so the limits are
            ' checked against the new quantities.
            If IsPostBack Then
                Dim sessionOrder = _order.CurrentSession
                sessionOrder.Concessions.Clear()
                ' Selected items
                For Each concession In GetSelectedConcessions(items)
                    concession.SessionId = sessionOrder.Id
                    sessionOrder.Concessions.Add(concession)
                Next
            End If
        End If

        ' Validation runs on every request. A missing cinema or a started payment redirects
        ' whatever the request type, while the quantity and value limits are reported only on
        ' postback.
        Dim validateOrderResult = _orderValidationService.Validate(_order, _orderVersionTracker)
        If Not validateOrderResult.IsValid Then
            Dim validationError = validateOrderResult.ValidationError
            If validationError.NoCinemaSet Then
                Response.Redirect(InternalUrls.GetErrorPageUrl(IsPrimaryLanguage, InternalUrls.ErrorMessage.None))
            End If
            If validationError.PaymentStarted Then
                Response.Redirect(InternetTicketing.Infrastructure.Routing.TicketingUrls.GetOrderCartUrl(InternetTicketing.Infrastructure.Routing.OrderCartMessageModes.PaymentStarted, IsPrimaryLanguage))
            End If
            If IsPostBack Then
                ' Only one limit message is shown, and the quantity limit takes precedence over
                ' the value limit.
                If validationError.MaxItemQuantityExceeded Then
                    PageData.ErrorMessage = String.Format(InternetTicketing.Infrastructure.Localisation.Concession.ErrorMaxItem, validationError.MaxItemQuantity)
                    _hasValidationError = True
                ElseIf validationError.MaxItemValueExceeded Then
                    Dim maxValueString As String = _formattingService.FormatCurrency(validationError.MaxItemValueInCents, True, Nothing, True)
                    PageData.ErrorMessage = String.Format(InternetTicketing.Infrastructure.Localisation.Concession.ErrorMaxValue, maxValueString)
                    _hasValidationError = True
                End If
            End If
        End If

        ' An order whose time has run out goes to the same timeout page the countdown control is
        ' given.
        If Not InitializeCountdown() Then
            Response.Redirect(InternetTicketing.Infrastructure.Routing.TicketingUrls.GetTimeoutUrl(InternetTicketing.Infrastructure.Routing.TimeoutPageModes.Standard, IsPrimaryLanguage, ""))
        End If

        ' because lasppromocode is in order object
        If Not String.IsNullOrWhiteSpace(mobjOrder.LastPromotionCode) Then
            txtPromotionCode.Value = mobjOrder.LastPromotionCode
            txtPromotionCode.Disabled = True
            PageData.DisplayPromotionHeader = True
            PageData.PromotionCodeEntered = True
        Else
            ' With no code on the order, the promotion header shows only when the cinema has
            ' active promotions. A result other than "OK" is logged, but the returned flag is
            ' still used.
            If InternetTicketingConfigurationService.AllowPromotionCodes Then
                Dim dataRes As String = Nothing
                PageData.DisplayPromotionHeader = _dataServices.HasActivePromotions(mobjOrder.CinemaID, dataRes)
                If dataRes <> "OK" Then
                    LogError("Page_Load", "Error retrieving promotions: " & dataRes)
                End If
            End If
        End If

        ' OrElse skips LoadConcessionsForDisplay when loading failed and returned Nothing.
        If items Is Nothing OrElse Not LoadConcessionsForDisplay(items) Then
            PageData.DisplayConcessions = False
        End If

        ' The controls get the order after the postback changes, so the cart shows the posted
        ' selection even when it was not saved.
        SignInWidget.Order = _order
        cart.Order = _order
        SetupSessionOverviewControl()
        InitializeBreadcrumb()
    End Sub

    ''' <summary>
    ''' The overview control is optional in the markup.
    ''' </summary>
    Private Sub SetupSessionOverviewControl()
        If SessionOverviewControl Is Nothing Then
            Return
        End If

        SessionOverviewControl.Cinema = _cinema
        SessionOverviewControl.Session = _session
        SessionOverviewControl.ScheduledFilm = _scheduledFilm
        SessionOverviewControl.Formatter = _formattingService
        SessionOverviewControl.IsPrimaryLanguage = IsPrimaryLanguage
    End Sub

    ''' <summary>
    ''' Every handled step saves the selection first. Confirm follows the same path as the Next
    ''' button, and any other step does nothing.
    ''' </summary>
    Private Sub BreadcrumbControl_Click(sender As Object, e As BreadcrumbClickEventArgs) Handles BreadcrumbControl.Click
        Select Case e.Step
            Case InternetTicketing.Infrastructure.Breadcrumb.Step.Tickets
                ContinueOrderAndRedirect("ibtnChangeTickets")
            Case InternetTicketing.Infrastructure.Breadcrumb.Step.Seats
                ContinueOrderAndRedirect("ibtnChangeSeats")
            Case InternetTicketing.Infrastructure.Breadcrumb.Step.Confirm
                ContinueOrderAndRedirect("ibtnPurchase")
        End Select
    End Sub

    ''' <summary>
    ''' Runs on Unload and disposes the data services created in the constructor.
    ''' </summary>
    Private Sub Page_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        If _dataServices IsNot Nothing Then _dataServices.Dispose()
    End Sub

    ''' <summary>
    ''' Turns the posted quantities into order concessions. Keys must match a loaded item. Unknown
    ''' keys set an error, and quantities of zero or less are ignored. Recognition items chosen by a
    ''' user who is not logged in are still returned, but the error flag stops them from being
    ''' saved.
    ''' </summary>
    Private Function GetSelectedConcessions(concessionItems As List(Of ConcessionItem)) As IEnumerable(Of Concession)
        Dim items As IDictionary(Of String, Integer) = FormUtility.ParsePostValue(Request.Form, Item.KeyPrefix)
        Dim recognitions As IDictionary(Of String, Integer) = FormUtility.ParsePostValue(Request.Form, Item.RecognitionPrefix)

        ' Ids must be unique among non-recognition items, or ToDictionary throws. Recognition
        ' items are keyed by Id and RecognitionId together, such as "123-7".
        Dim allConcessions = concessionItems.Where(Function(c) Not c.IsRecognition).ToDictionary(Function(c) c.Id)
        Dim allRecognitions = concessionItems.Where(Function(c) c.IsRecognition).ToDictionary(Function(c) c.Id & "-" & c.RecognitionId.Value.ToString())

        Dim invalidItems As New List(Of String)
        Dim selectedLoyaltyItems = New List(Of ConcessionItem)
        Dim selectedConcessions As New List(Of Concession)

        ' Posting item-123=2 and item-456=0 maps 123 with quantity 2 and skips 456.
        For Each selectedItem In items.Where(Function(p) p.Value > 0)
            Dim concession As ConcessionItem = Nothing
            If allConcessions.TryGetValue(selectedItem.Key, concession) Then
                selectedConcessions.Add(_orderConcessionService.Map(concession, selectedItem.Value))
            Else
                invalidItems.Add(selectedItem.Key)
            End If
        Next

        For Each selectedRecognition In recognitions.Where(Function(p) p.Value > 0)
            Dim concession As ConcessionItem = Nothing
            If allRecognitions.TryGetValue(selectedRecognition.Key, concession) Then
                selectedConcessions.Add(_orderConcessionService.Map(concession, selectedRecognition.Value))
                selectedLoyaltyItems.Add(concession)

            Else
                invalidItems.Add(selectedRecognition.Key)
            End If
        Next


        If invalidItems.Any() Then
            PageData.ErrorMessage = InternetTicketing.Infrastructure.Localisation.Concession.ErrorMissingItem
            LogError("Page_Load", "Invalid items in POST: " & String.Join(", ", invalidItems))
            _hasValidationError = True
        End If

        ' Only the first member-only item is named in the message.
        If Not _userLoggedIn AndAlso selectedLoyaltyItems.Any Then
            Dim itemDescription = selectedLoyaltyItems.First.GetDisplayDescription.GetTranslation(IsPrimaryLanguage)
            PageData.ErrorMessage = $"{itemDescription}: {InternetTicketing.Infrastructure.Localisation.Concession.ErrorMemberOnly}"
            _hasValidationError = True
        End If

        Return selectedConcessions

    End Function

    ''' <summary>
    ''' Shared so that the web method, which has no page instance, can use it. It returns False with
    ''' order set to Nothing when there is no request context, the session id is blank, the lookup
    ''' fails or is not "OK", or an exception occurs. Each case is logged.
    ''' </summary>
    Private Shared Function TryGetOrder(ByRef order As Vista.Connect.WebClient.Order, userSessionId As String) As Boolean


        Dim logger = Vista.Web.DependencyModule.Kernel.Get(Of Vista.Web.ILogger)()

        Try
            Dim context = HttpContext.Current
            If context Is Nothing Then
                LogError(logger, "GetOrder", "Attempting to retrieve order from a thread without a request context.")
                order = Nothing
                Return False
            End If

            ' VB Trim turns Nothing into an empty string, so a null id is caught here too.
            If Trim(userSessionId) = "" Then
                LogError(logger, "GetOrder", "Customer ID cannot be resolved, therefore could not make an order for this customer as could not uniquely identify them.")
                order = Nothing
                Return False
            End If

            Dim resultIndicator As String = Nothing

            order = visUtilities.GetOrder(userSessionId, resultIndicator)

            If order Is Nothing OrElse resultIndicator <> "OK" Then
                LogError(logger, "GetOrder", "There was a problem getting your local order.")
                order = Nothing
                Return False
            End If

            Return True
        Catch ex As Exception
            LogError(logger, "GetOrder", "Error retrieving order data" & ex.Message.ToString())
            order = Nothing
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Time left is measured from the web client order's LastUpdated against the configured limit
    ''' in seconds.
    ''' </summary>
    Private Function InitializeCountdown() As Boolean
        Dim tracker As New OrderTimeTracker With {
                .StartTime = mobjOrder.LastUpdated,
                .TimeLimit = InternetTicketingConfigurationService.OrderTimeLimitInSeconds
            }

        countdownTimer.OrderTimeTracker = tracker
        countdownTimer.TimeoutUrl = InternetTicketing.Infrastructure.Routing.TicketingUrls.GetTimeoutUrl(InternetTicketing.Infrastructure.Routing.TimeoutPageModes.Standard, IsPrimaryLanguage, "")

        Return tracker.HasTimeLeft
    End Function

    ''' <summary>
    ''' The seating step is hidden when manual seat selection is off or the session is not allocated
    ''' seating. It is disabled when seat selection is unavailable and seat-first ordering is off.
    ''' </summary>
    Private Sub InitializeBreadcrumb()
        Dim cinema = _cinemaService.GetById(_order.CinemaId)
        Dim options As InternetTicketing.Infrastructure.Breadcrumb.Options = UIUtilities.GetBreadcrumbOptions(cinema, IsPrimaryLanguage)

        If Not InternetTicketingConfigurationService.EnableManualSeatSelection Then
            options.HideSeating = True
        Else
            'get the session to run a check on IsAllocatedSeating
            Dim currentSession As Vista.Connect.Session = _sessionRepository.GetSessionForCinema(CStr(_order.CurrentSessionId), _order.CinemaId)
            options.HideSeating = Not currentSession.IsAllocatedSeating
        End If

        options.DisableSeating = Not _order.CurrentSession.IsSeatSelectionAvailable AndAlso Not InternetTicketingConfigurationService.EnableSeatFirstOrdering

        BreadcrumbControl.Breadcrumb = New InternetTicketing.Infrastructure.Breadcrumb(InternetTicketing.Infrastructure.Breadcrumb.Step.Concessions, options)
    End Sub

    Private Sub LogError(ByVal methodName As String, ByVal errorMessage As String)
        LogError(_logger, methodName, errorMessage)
    End Sub

    Private Shared Sub LogError(logger As Vista.Web.ILogger, ByVal methodName As String, ByVal errorMessage As String)
        logger.LogMessage(String.Format("{0} ({1}): {2}", ClassName, methodName, errorMessage))
    End Sub

    ''' <summary>
    ''' Returns Nothing when the list is empty or loading throws, each with its own message.
    ''' Page_Load then skips the postback rebuild and hides the concessions.
    ''' </summary>
    Private Function GetConcessionItems() As List(Of ConcessionItem)
        Dim cinema = _cinemaService.GetById(_order.CinemaId)
        Try
            Dim concessions As IEnumerable(Of ConcessionItem) = _ticketingProcessConcessionItemService.GetConcessionsForTicketingProcess(cinema).ToList()

            If Not concessions.Any() Then
                PageData.ErrorMessage = InternetTicketing.Infrastructure.Localisation.Concession.ErrorLoading
                Return Nothing
            End If

            ' Materialised with ToList so that ApplyPromotions changes the same objects that are
            ' returned.
            Dim filtered = FilterLoyaltyItems(cinema, concessions).ToList

            If InternetTicketingConfigurationService.AllowPromotionCodes Then
                If Not String.IsNullOrWhiteSpace(mobjOrder.LastPromotionCode) Then
                    ApplyPromotions(filtered)
                End If
            End If

            Return filtered

        Catch ex As Exception
            LogError("GetConcessions", "Error retrieving order data: " & ex.Message.ToString())
            PageData.ErrorMessage = InternetTicketing.Infrastructure.Localisation.Concession.ErrorConcessionLoad

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Without loyalty integration, recognition items are removed entirely.
    ''' </summary>
    Private Function FilterLoyaltyItems(cinema As Vista.Connect.Cinema, concessions As IEnumerable(Of ConcessionItem)) As IEnumerable(Of ConcessionItem)

        'Show all concession items if loyalty integration is disabled
        If Not _configurationService.HasLoyaltyIntegration Then
            Return concessions.Where(Function(i) Not i.IsRecognition)
        End If

        ' A Nothing cinema makes the condition Nothing, which If treats as False. In a gift store,
        ' items whose Id is a loyalty program's renewal item are removed.
        If cinema?.IsGiftStore Then
            Dim loyaltyReferenceData = visLoyaltyUtility.GetReferenceData(False)
            If loyaltyReferenceData IsNot Nothing Then
                Dim loyaltyCodes = New HashSet(Of String)(loyaltyReferenceData.Programs.Where(Function(p) Not String.IsNullOrEmpty(p.RenewItemId)).[Select](Function(p) p.RenewItemId))
                concessions = concessions.Where(Function(i) Not loyaltyCodes.Contains(i.Id))

            End If
        End If

        Dim showToNonMembers = InternetTicketingConfigurationService.LoyaltyShowConcessionsToNonMembers

        ' Unrestricted items are always kept. Loyalty-restricted items are kept only when
        ' configuration shows them to non-members or the user is logged in.
        Return concessions.Where(Function(i) Not i.RestrictToLoyalty OrElse (i.RestrictToLoyalty AndAlso (showToNonMembers OrElse _userLoggedIn)))
    End Function

    ''' <summary>
    ''' Saves the current session's concessions. It returns False on a validation error, a failed
    ''' save or an exception, and the caller then skips the redirect so the page renders again with
    ''' PageData.
    ''' </summary>
    Private Function OrderConcessions() As Boolean
        If _hasValidationError Then Return False

        Try
            If Not _orderService.OrderConcessions(_order, _order.CurrentSessionId.Value) Then
                LogError("OrderConcessions", "Could not save your order.")
                Return False
            End If

            Return True
        Catch ex As Exception
            LogError("OrderConcessions", ex.Message.ToString())
            Return False
        End Try
    End Function

    Private Sub NextClick(sender As Object, e As EventArgs) Handles btnConcessionsNext.ServerClick
        ContinueOrderAndRedirect("ibtnPurchase")
    End Sub

    'Added Clicked Button Parameter to be used for Changes Clicks
    Private Sub ContinueOrderAndRedirect(ByVal buttonPressed As String)
        ' When the save fails, no redirect happens and the page renders normally with its error
        ' message.
        If Not OrderConcessions() Then Return
        Dim nextUrl As String
        'Create Case Statement for different buttons the user may click
        Select Case buttonPressed
            Case "ibtnChangeTickets"
                nextUrl = InternetTicketing.Infrastructure.Routing.TicketingUrls.GetSelectTicketsUrl(IsPrimaryLanguage)
            Case "ibtnChangeSeats"
                nextUrl = InternetTicketing.Infrastructure.Routing.TicketingUrls.GetSelectSeatsUrl(IsPrimaryLanguage)
            Case Else
                ' AndAlso short-circuits, so the cached loyalty lookup runs only after the config
                ' and item checks pass.
                If InternetTicketingConfigurationService.DisplayPayWithPointsPage AndAlso MemberHasItemsInOrderToDiscount() AndAlso CinemaAllowsLoyalty() Then
                    nextUrl = visUtilities.GetPayWithPointsURL("1")
                Else
                    nextUrl = InternetTicketing.Infrastructure.Routing.TicketingUrls.GetConfirmUrl(IsPrimaryLanguage)
                End If
        End Select

        Response.Redirect(nextUrl)
    End Sub

    ''' <summary>
    ''' A Static local in an instance method lives as long as this page object, so the lookup runs
    ''' at most once per request. The result is True only when the order reports itself eligible and
    ''' has at least one ticket or concession.
    ''' </summary>
    Private Function MemberHasItemsInOrderToDiscount() As Boolean
        Static _AlreadyChecked As Dictionary(Of String, Object) =
            New Dictionary(Of String, Object)

        If Not _AlreadyChecked.ContainsKey("MemberHasItemsInOrderToDiscount") Then
            Dim ticketsInOrder As ArrayList = Nothing
            Dim concessionsInOrder As ArrayList = Nothing
            Dim DiscountPoints As Boolean

            DiscountPoints = mobjOrder.ItemsAvailableForLtyPointsDiscountPayment(ticketsInOrder, concessionsInOrder)

            If DiscountPoints Then
                If (ticketsInOrder IsNot Nothing AndAlso ticketsInOrder.Count > 0) OrElse
                    (concessionsInOrder IsNot Nothing AndAlso concessionsInOrder.Count > 0) Then
                    _AlreadyChecked.Add("MemberHasItemsInOrderToDiscount", True)
                    Return True
                End If
            End If
            _AlreadyChecked.Add("MemberHasItemsInOrderToDiscount", False)
        End If
        Return CBool(_AlreadyChecked("MemberHasItemsInOrderToDiscount"))
    End Function

    ''' <summary>
    ''' The result is cached per cinema in the ASP.NET cache with a 30-minute sliding expiry. A
    ''' separate DataServices instance is created for the lookup and disposed in Finally.
    ''' </summary>
    Private Function CinemaAllowsLoyalty() As Boolean
        Dim allowsLoyalty As Boolean
        Dim cacheKey As String = String.Format("CinemaAllowsLoyalty_{0}", mobjOrder.CinemaID)

        If Cache(cacheKey) IsNot Nothing Then
            allowsLoyalty = CBool(Cache(cacheKey))
        Else
            Dim dataServices As Vista.Connect.WebClient.DataServices = visUtilities.GetDataServices()
            Try
                allowsLoyalty = dataServices.IsCinemaLoyaltyEnabled(mobjOrder.CinemaID)
            Finally
                dataServices.Dispose()
            End Try

            Cache.Insert(cacheKey, allowsLoyalty, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(30))
        End If

        Return allowsLoyalty

    End Function


    ''' <summary>
    ''' Loads the promotion rows for the order's code and keeps one promotion per item. When the
    ''' cinema-operator setting is on, the session's operator code is looked up first and passed to
    ''' the query. Null price, discount or amount-off columns become 0. Any exception is logged and
    ''' leaves the list empty.
    ''' </summary>
    Private Shared Function GetPromotionItems(ByVal order As Vista.Connect.WebClient.Order) As List(Of Vista.Connect.Promotion)

        ' must return list of PromoItems, not use session cache because filtering may remove items not eligible for present order  
        Dim promotions As New List(Of Vista.Connect.Promotion)
        ' may get 2 rows because one promotions may be used in multiple HOs
        ' may get additional rows because promotion can apply to session(s) that are not of interest to current order

        Dim db As Vista.Connect.WebClient.DataServices = Nothing

        Try
            db = New Vista.Connect.WebClient.DataServices(visUtilities.GetDBAppId(), visUtilities.GetConnectString())
            Dim cinemaDisplaySettings = Vista.Web.DependencyModule.Kernel.Get(Of Vista.Connect.Configuration.Cinema.ICinemaDisplaySettings)()
            Dim promoSessionMembership As String = ""

            If cinemaDisplaySettings.IncludeCinOperatorSite Then
                ' must get HO membership 
                Dim sessionCinOperator As System.Data.DataSet = db.GetSessionDetail(order.CinemaID, CInt(order.CurrentSessionID), Nothing)

                If Vista.Connect.WebClient.DataServices.HasRows(sessionCinOperator) Then
                    Dim Session As System.Data.DataRow = sessionCinOperator.Tables(0).Rows(0)
                    promoSessionMembership = Session.Field(Of String)("CinOperator_strCode")
                End If
            End If

            If order.LastPromotionCode <> "" Then
                Dim dsPromotionDetails As System.Data.DataSet = db.GetPromotionDetails(order.CinemaID, promoSessionMembership, order.LastPromotionCode, Nothing)

                If Vista.Connect.WebClient.DataServices.HasRows(dsPromotionDetails) = True Then

                    Dim promotionItems = From row In dsPromotionDetails.Tables(0) Select New Vista.Connect.Promotion() With {
                        .Code = row.Field(Of String)("PromotionH_strCode"),
                        .ItemId = row.Field(Of String)("Item_strItemId"),
                        .ReportCode = row.Field(Of String)("PromotionD_strRptCode"),
                        .Price = If(row.Field(Of Integer?)("PromotionD_intPrice"), 0),
                        .Discount = If(row.Field(Of Decimal?)("PromotionD_decDiscount"), CDec(0)),
                        .PriceOff = If(row.Field(Of Integer?)("PromotionD_intPriceOff"), 0),
                        .PromotionActivationCode = row.Field(Of String)("PromotionH_strPromCode")
                    }

                    ' Grouping by ItemId keeps the first row for each item. This makes ItemId
                    ' unique, which the ToDictionary in ApplyPromotions relies on.
                    promotions = (From promotion In promotionItems Group By promotion.ItemId Into g = Group Select g.FirstOrDefault()).ToList()

                End If
            End If
        Catch ex As Exception

            LogError(Vista.Web.DependencyModule.Kernel.Get(Of Vista.Web.ILogger)(), "GetPromotionItems", ex.Message.ToString)

        Finally
            If db IsNot Nothing Then
                db.Dispose()
            End If
        End Try

        Return promotions

    End Function

    ''' <summary>
    ''' Page method called from script. It is shared and runs without the page lifecycle, so it
    ''' loads the order itself from the user session id. It returns the matching promotions and the
    ''' order's new last-updated value, serialized in the format WebFormsOrderVersionTracker uses.
    ''' </summary>
    <WebMethod()>
    Public Shared Function AddPromotionCode(ByVal promotionCode As String) As Object

        Dim PromoCodeResult = New With {.promotions = New List(Of Vista.Connect.Promotion), .lastUpdated = CType(Nothing, String)}

        Dim inetConfigService = Vista.Web.DependencyModule.Kernel.Get(Of InternetTicketing.Domain.Services.IInternetTicketingConfigurationService)()

        If Not inetConfigService.AllowPromotionCodes Then
            Return PromoCodeResult
        End If

        Try
            Dim dataRes As String = Nothing
            Dim order As Vista.Connect.WebClient.Order = Nothing
            Dim sessionService As Vista.Connect.Services.IUserSessionService = Vista.Web.DependencyModule.Kernel.Get(Of Vista.Connect.Services.IUserSessionService)()

            ' obtain current webClient order
            If Not TryGetOrder(order, sessionService.GetUserSessionId()) Then Return PromoCodeResult

            ' An empty code leaves the list empty, so the check below clears any code already on
            ' the order.
            If promotionCode <> "" Then
                order.LastPromotionCode = promotionCode
                PromoCodeResult.promotions = GetPromotionItems(order)
            End If

            ' If there aren't any promotions for the code, reset the
            ' LastPromotionCode.  This was put in so one doesn't end up with
            ' a promocode attached to an order when the Promotion ends.
            If Not PromoCodeResult.promotions.Any() Then
                order.LastPromotionCode = ""
            End If

            ' Save the changes
            order.PersistOrder(dataRes)

            ' The order is loaded again after persisting so that the returned stamp is the saved
            ' LastUpdated.
            If TryGetOrder(order, sessionService.GetUserSessionId()) Then
                PromoCodeResult.lastUpdated = WebFormsOrderVersionTracker.SerializeDate(order.LastUpdated)
            End If

        Catch ex As Exception

            LogError(Vista.Web.DependencyModule.Kernel.Get(Of Vista.Web.ILogger)(), "AddPromotionCode", ex.ToString)

        End Try

        Return PromoCodeResult

    End Function

    ''' <summary>
    ''' Fills PageData.Tabs from the items, in their order, with the quantities already in the
    ''' order's current session. Returns False when there is nothing to show.
    ''' </summary>
    Private Function LoadConcessionsForDisplay(items As List(Of ConcessionItem)) As Boolean
        ' Tabs appear in the order their TabId first occurs. Items with TabIds 2, 1, 2 give tab 2
        ' with two items, then tab 1.
        If Not items.Any() Then Return False

        Dim maxQuantity = InternetTicketingConfigurationService.MaxConcessionItemQuantity
        Dim ordered = _order.CurrentSession.Concessions

        For Each concession In items
            Dim tab = PageData.Tabs.FirstOrDefault(Function(t) t.Id = concession.TabId)
            If tab Is Nothing Then
                tab = New Tab(concession.TabId, If(concession.TabName Is Nothing, "", concession.TabName.GetTranslation(IsPrimaryLanguage)))
                PageData.Tabs.Add(tab)
            End If

            Dim displayItem As New Item With {
                .Id = concession.Id,
                .RecognitionId = concession.RecognitionId,
                .Description = concession.GetDisplayDescription().GetTranslation(IsPrimaryLanguage),
                .ExtendedDescription = concession.GetDisplayExtendedDescription().GetTranslation(IsPrimaryLanguage),
                .PriceInCents = concession.PriceInCents,
                .PromotionPrice = concession.PromotionPriceInCents,
                .OriginalDisplayPrice = _formattingService.FormatCurrency(concession.PriceInCents, True, Nothing, True),
                .PromotionDisplayPrice = _formattingService.FormatCurrency(If(concession.PromotionPriceInCents, concession.PriceInCents), True, Nothing, True),
                .PromotionActivationCode = concession.PromotionActivationCode,
                .MaxQuantity = maxQuantity,
                .Quantity = ordered.Where(Function(c) c.ItemId = concession.Id AndAlso Nullable.Equals(c.RecognitionId, concession.RecognitionId)).Sum(Function(c) c.Quantity),
                .IsUnavailable = (concession.RestrictToLoyalty OrElse concession.IsRecognition) AndAlso Not _userLoggedIn,
                .ImageUri = concession.ImageUri
            }
            tab.Items.Add(displayItem)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Gives each item that the order's promotion code covers its promotion price: the
    ''' promotion's price, else its percentage discount, else its amount off.
    ''' </summary>
    Private Sub ApplyPromotions(items As List(Of ConcessionItem))
        Dim promotions = GetPromotionItems(mobjOrder).ToDictionary(Function(p) p.ItemId)

        ' Recognition items never receive code promotions.
        For Each concession In items.Where(Function(i) Not i.IsRecognition)
            Dim promotion As Vista.Connect.Promotion = Nothing
            If Not promotions.TryGetValue(concession.Id, promotion) Then Continue For

            concession.PromotionPriceInCents = GetPromotionPrice(concession.PriceInCents, promotion)
            concession.PromotionActivationCode = promotion.PromotionActivationCode
        Next
    End Sub

    ''' <summary>
    ''' A fixed price above zero wins; otherwise a percentage discount applies; otherwise the amount
    ''' off, floored at zero. At 1050 cents with Discount 15, 1050 × 85 / 100 = 892.5, which rounds
    ''' away from zero to 893. A PriceOff of 1200 on 1000 gives 0. If all three are zero the price
    ''' is unchanged.
    ''' </summary>
    Private Shared Function GetPromotionPrice(priceInCents As Integer, promotion As Vista.Connect.Promotion) As Integer
        If promotion.Price > 0 Then Return promotion.Price
        If promotion.Discount > 0 Then Return CInt(Math.Round(priceInCents * (100D - promotion.Discount) / 100D, MidpointRounding.AwayFromZero))
        Return Math.Max(0, priceInCents - promotion.PriceOff)
    End Function

End Class
