Imports System.Globalization
Imports System.Threading
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Ninject
Imports visDialogs
Imports visUtilities
Imports Vista.Connect
Imports Vista.Connect.Services
Imports Vista.Web
Imports InternetTicketing.Domain
Imports InternetTicketing.Domain.Configuration
Imports InternetTicketing.Infrastructure
Imports InternetTicketing.Infrastructure.Routing

Public Class SelectSeatsDialog
    Inherits OrderPage

    Private _order As Order
    Private _cinema As Cinema
    Private _session As Session
    Private _orderVersionTracker As IClientOrderVersionTracker

    Private ReadOnly _cinemaRepository As Vista.Web.Repository.IReadOnlyRepository(Of Cinema) _
        = DependencyModule.Kernel.Get(Of Vista.Web.Repository.IReadOnlyRepository(Of Cinema))()

    Private ReadOnly _logger As ILogger

    Private ReadOnly _configurationService As IConfigurationService _
        = DependencyModule.Kernel.Get(Of IConfigurationService)()

    Private ReadOnly _webSeatingSettings As IWebSeatingSettings _
        = DependencyModule.Kernel.Get(Of IWebSeatingSettings)()

    Private mobjOrder As WebClient.Order
    Protected Property PrimaryLanguageCultureInfo As CultureInfo
    Protected Property ShowSpecialSeats As Boolean
    Protected Property ShowHouseSeats As Boolean
    Protected Property ShowPlaceholderSeats As Boolean
    Protected Property ShowSofaSeats As Boolean
    Protected Property ErrorMessage As String

    Private _IsAltLang As Boolean
    Private _CinemaName As String

    Private ReadOnly _userLangService As IUserLanguageService _
        = DependencyModule.Kernel.Get(Of IUserLanguageService)()

    Private ReadOnly _cartDisplaySettings As ICartDisplaySettings _
        = DependencyModule.Kernel.Get(Of ICartDisplaySettings)()

    Private ReadOnly _cartMapper As InternetTicketing.Controls.Cart.CartMapper _
        = DependencyModule.Kernel.Get(Of InternetTicketing.Controls.Cart.CartMapper)()

    Public Sub New()
        _logger = DependencyModule.Kernel.Get(Of ILogger)()
    End Sub

    ''' <summary>
    ''' Runs in Init so the config-level seat flags exist before Page_Load.
    ''' UpdateSeatDisplaySettings can then only switch sofa and placeholder display off, never on.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        LoadSettings()
    End Sub

    ''' <summary>
    ''' Order matters here. The cinema comes before the seat settings, the session before
    ''' EnsureSeatsAreAvailableToSelect, GetOrder before ResetOrderForNewPurchase, and the tracker
    ''' before EnsureOrderIsOkToEdit.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        PrimaryLanguageCultureInfo = _configurationService.PrimaryLanguageCultureInfo
        IsAltLang = _userLangService.IsAltLang()

        ' Store the details of the order in progress, the cinema we are purchasing at and the current session
        _order = LoadInProgressOrder()
        _cinema = LoadCinema(_order)
        CinemaName = _cinema.GetDisplayName().GetTranslation(Not IsAltLang)
        
        EnsureSiteIsOpenForSales(_cinema)

        ' Load seats in sessions
        UpdateSeatDisplaySettings(_cinema)
        _session = LoadSession(_order)
        GetOrder()

        EnsureSeatsAreAvailableToSelect()

        ResetOrderForNewPurchase(mobjOrder, _order)

        ' Set up various other useful objects
        _orderVersionTracker = New WebFormsOrderVersionTracker(_order, txtDateOrderChanged, Me)
        EnsureOrderIsOkToEdit(_order, _session, _orderVersionTracker)

        BindSessions()
    End Sub

    Private Sub BindSessions()
        ' Bound only on the first request. On postbacks the repeater relies on its view state, so
        ' the session list is not refreshed after a save.
        If Not IsPostBack Then
            ' Only sessions showing a change-seats link are listed. Without the ShowTimeAscending
            ' setting, the mapper's order is kept.
            Dim sessionViewModels = _cartMapper.MapToCartViewModel(_order, True).Sessions.Where(Function(s) s.IsDisplayingChangeSeatsLink)

            If (_cartDisplaySettings.BasketSessionsSortOrder = BasketSessionsSortOrder.ShowTimeAscending) Then
                sessionViewModels = sessionViewModels.OrderBy(Function(s) s.ShowTime)
            End If

            rptSessions.DataSource = sessionViewModels.ToList()
            rptSessions.DataBind()
        End If
    End Sub

    Protected Property IsAltLang As Boolean
        Get
            Return _IsAltLang
        End Get
        Set(value As Boolean)
            _IsAltLang = value
        End Set
    End Property

    Protected Property CinemaName As String
        Get
            Return _CinemaName
        End Get
        Set(value As String)
            _CinemaName = value
        End Set
    End Property

    Private Function OrderSeats(seatData As String) As Boolean
        Dim msPurchaseError As String
        Dim iReturnCode As Integer = mobjOrder.SetSelectedSeats(_session.SessionId, seatData, msPurchaseError)

        ' 1. Check if seats were selected successfully. This does not guarantee that all allocated seats in the session
        ' have been selected if one is sat under the last sofa seat
        If iReturnCode = 0 AndAlso CheckAllSessionSeatsAllocated() Then
            ' If successful, update the order
            If Not mobjOrder.PersistOrder(msPurchaseError) Then
                ' A persist failure throws rather than setting ErrorMessage, so the in-progress
                ' order is not reloaded on this path.
                Throw New Exception("Error persisting order. Outcome: " & msPurchaseError)
            End If

            Return True
        End If

        Select Case iReturnCode
            Case 1
                LogError("'Some sort of low level system Error eg database 'down' or 'timeout'", "OrderSeats")
                ErrorMessage = Localisation.SelectSeats.ErrorContactingCinema
            Case 2
                LogError("WebClient Returned 2 - Invalid seat data, could not set seats.", "OrderSeats")
                ErrorMessage = Localisation.SelectSeats.ErrorGettingSeats
            Case 3
                'This is not really and error condition - just a record of why we have not been able to assign the seats to the user.
                LogError("The user has chosen seats that were available at time of getting seat data but have been sold by this or another sales device since then.", "OrderSeats")
                'We should not need to re-load the seat data for th sesions selected after this function has completed, as the seat selection just checks if the seat is flagged as still available. The seats are only actually allocated after as final call to the PersistOrder webmethod. 
                'It will also Reset the selected booked seats. 
                ErrorMessage = Localisation.SelectSeats.ErrorSeatsNotAvailable
            Case 4
                LogError("WebClient Returned 4 - Invalid seat data, could not set seats.", "OrderSeats")
                ErrorMessage = Localisation.SelectSeats.ErrorGettingSeats
            Case -1
                ' Bit of a cop-out here, but at least we can handle a situation we were seeing quite a lot!
                LogError("Could not connect to the cinema, check Network Ok, if Ok check SalesServer at Cinema.", "OrderSeats")
                ErrorMessage = Localisation.SelectSeats.ErrorContactingCinema
            ' Return code 0 also lands here when CheckAllSessionSeatsAllocated failed, so the log
            ' reads "WebClient Returned 0" and the customer sees ErrorGettingSeats.
            Case Else
                LogError("WebClient Returned " & CType(iReturnCode, String) & " - Unexpected error. Check SalesSrvr and VistaDBEngine logs at cinema. Also check WebClient log at web server", "OrderSeats")
                ErrorMessage = Localisation.SelectSeats.ErrorGettingSeats
        End Select

        ' Re-load the in progress order here as the set seats method has updated the latest order. This issue was found when multiple simultaneous purchases at the same
        ' cinema hit the optimistic concurrency on the web client. The order would be updated but the website was using an outdated version of the in progress order here
        ' which pre-dated the version stored in the database by the web client. This led to 'order has been updated on another device' error.
        _order = LoadInProgressOrder()

        ' The tracker must take the reloaded order's time. Otherwise the next postback compares
        ' against the stale time and reports the order as changed elsewhere.
        _orderVersionTracker.SetClientOrderLastUpdatedTime(_order.LastUpdatedTime)
        Return False
    End Function

    Private Sub Done_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ibtnNext.ServerClick
        ' The dialog is closed only after a successful save. The script first checks that the
        ' parent's dialog object exists, so it does nothing when the page is not hosted in that
        ' parent.
        If UpdateSeats() Then
            ScriptManager.RegisterStartupScript(Me,
                                            Me.[GetType](),
                                            "CloseDialog",
                                            "window.parent.Vista.Cart.SelectSeatsDialog && window.parent.Vista.Cart.SelectSeatsDialog.close();",
                                            True)
        End If
    End Sub

    ''' <summary>
    ''' Returns False when the hidden seat field is blank, so Done_Click leaves the dialog open and
    ''' ChangeSessionCommand stays on the current session.
    ''' </summary>
    Private Function UpdateSeats() As Boolean
        'If the seat list has changed
        If Not String.IsNullOrWhiteSpace(txtSeatInfo.Value) Then            ' this is so it is only run with one user if it is run on two tabs

            Dim seats As String
            ' A trailing "|" is always appended before the value goes to SetSelectedSeats, so a
            ' value of "X" is sent as "X|".
            seats = txtSeatInfo.Value & "|"
            Return OrderSeats(seats)
        End If

        Return False
    End Function

    Private Function CheckAllSessionSeatsAllocated() As Boolean
        ' Reads the allocation state from the web client order, which SetSelectedSeats has just
        ' updated, not from the domain session.
        Dim ws = mobjOrder.Sessions.Session(_session.SessionId)

        Return ws.SeatsSelected
    End Function

    Private Sub GetOrder()
        Dim locErrorMessage As String

        ' Get customer session ID
        Dim customerSessionID As String = UserSessionService.GetUserSessionId()
        ' A blank customer session id stops the page before any order lookup.
        If String.IsNullOrWhiteSpace(customerSessionID) Then
            Throw New Exception("Customer ID cannot be resolved, therefore could not make an order for this customer as could not uniquely identify them. This should not happen, potentially someone trying to hack the site, so catch here.")
        End If

        ' Load in the order. In earlier versions of the code, the ticket availability for each session was checked,
        ' however they had already all been checked as part of the 'Edit session' page / webservice method, and we don't
        ' yet have the infrastructure to perform better error handling if we find tickets that are no longer available here
        mobjOrder = visUtilities.GetOrder(customerSessionID, locErrorMessage)
        ' Anything other than exactly "OK" in the error message counts as failure, even when an
        ' order object came back.
        If mobjOrder Is Nothing OrElse locErrorMessage <> "OK" Then
            Throw New Exception("Error getting local order.")
        End If
    End Sub

    Private Function LoadCinema(ByVal order As Order) As Cinema
        Return _cinemaRepository.GetById(order.CinemaId)
    End Function

    Private Function LoadSession(ByVal order As Order) As Session
        ' A session id in the request overrides the order's current session. An empty one falls
        ' back to CurrentSessionId.
        Dim sessionId As String = If(String.IsNullOrEmpty(RequestSessionId), CStr(order.CurrentSessionId), RequestSessionId)

        Return MyBase.LoadSession(order.CinemaId, sessionId)
    End Function

    Private Sub EnsureSeatsAreAvailableToSelect()
        If Not InternetTicketingConfigurationService.EnableManualSeatSelection Then
            Throw New Exception("Seat selection is not available.")
        End If

        If Not _session.IsAllocatedSeating Then
            Throw New Exception("Session is not an allocated session.")
        End If
    End Sub

    ''' <summary>
    ''' Runs on every PreRender. The tracker and timer read LastUpdated only after TransContinue has
    ''' run. With a limit of 600, the timer runs out 600 seconds after that LastUpdated value.
    ''' </summary>
    Private Function InitCountdownControl() As Boolean
        With mobjOrder
            Dim buyerConfirmationRequired As String = Nothing
            .TransContinue(buyerConfirmationRequired)
            _orderVersionTracker.SetClientOrderLastUpdatedTime(.LastUpdated)

            Dim orderTimeTracker = New OrderTimeTracker()
            orderTimeTracker.StartTime = .LastUpdated
            orderTimeTracker.TimeLimit = InternetTicketingConfigurationService.OrderTimeLimitInSeconds

            countdownTimer.OrderTimeTracker = orderTimeTracker
            countdownTimer.TimeoutUrl = TicketingUrls.GetTimeoutUrl(TimeoutPageModes.Normal, IsPrimaryLanguage, "")
            Return orderTimeTracker.HasTimeLeft
        End With
    End Function

    Private Sub LoadSettings()
        ShowSofaSeats = SeatingSettings.DisplaySofaSeats
        ShowPlaceholderSeats = InternetTicketingConfigurationService.DisplayPlaceholderSeats
        ' Special seats are shown exactly when wheelchair seats are not displayed as sold.
        ShowSpecialSeats = Not _webSeatingSettings.DisplayWheelchairSeatsAsSold
        ShowHouseSeats = InternetTicketingConfigurationService.ShowHouseSeats
    End Sub

    ''' <summary>
    ''' A cinema without sofa display turns off placeholder seats as well as sofa seats.
    ''' </summary>
    Private Sub UpdateSeatDisplaySettings(cinema As Cinema)
        If Not cinema.DisplaySofaSeats Then
            ShowPlaceholderSeats = False
            ShowSofaSeats = False
        End If
    End Sub

    ''' <summary>
    ''' Priority seats are requested when either placeholder or sofa seats are shown. They are
    ''' dropped only when both are off.
    ''' </summary>
    Private ReadOnly Property IncludePrioritySeats As Boolean
        Get
            If Not ShowPlaceholderSeats AndAlso Not ShowSofaSeats Then
                Return False
            End If

            Return True
        End Get
    End Property

    Private Sub InitSeatingControl()
        Dim ws = mobjOrder.Sessions.Session(_session.SessionId)
        Dim onlyDisplayAreasWithTickets As Boolean = InternetTicketingConfigurationService.OnlyDisplayAreasWithTickets
        ' Changes needed here to temporarily include request details as this call is set to always use defaults if parameters sent
        Dim mobjSeatData = ws.GetSeatingModel(New WebClient.Services.Requests.GetLayoutDataRequest(False, True, IncludePrioritySeats, onlyDisplayAreasWithTickets, InternetTicketingConfigurationService.IncludeSeatName, False, True))

        objSeatPlan.SeatDataModel = mobjSeatData
        objSeatPlan.CinemaSofaEnabled = If(ShowSofaSeats, visWebSeatingControl.SeatingControl.YesOrNo.yYes, visWebSeatingControl.SeatingControl.YesOrNo.yNo)
        objSeatPlan.ImageStore = "./Images/Seating/"
        objSeatPlan.ImageFormat = "png"
        objSeatPlan.RowDescriptionWidth = 15

        Dim imageSizesString = InternetTicketingConfigurationService.ImageSizes

        ' ImageSizes is a "|"-separated list of integers. "26|32" gives {26, 32} and "26||32" also
        ' gives {26, 32}, because empty entries are dropped. A non-numeric entry makes
        ' Integer.Parse throw a FormatException.
        If String.IsNullOrEmpty(imageSizesString) Then
            ' if no config value set then a default value is set on the SeatImageSizes that is defined
            objSeatPlan.SeatImageSizes = New Integer() {26}
        Else
            objSeatPlan.SeatImageSizes = imageSizesString.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Integer.Parse(s)).ToArray
        End If

        ' Case-sensitive match. Any other value, including "continuous" or Nothing, selects Jump.
        If _webSeatingSettings.SeatSelectionMode = "Continuous" Then
            objSeatPlan.SeatMovementType = visWebSeatingControl.SeatingControl.SeatMovementTypeEnum.Continuous
        Else
            objSeatPlan.SeatMovementType = visWebSeatingControl.SeatingControl.SeatMovementTypeEnum.Jump
        End If

        objSeatPlan.WheelChairSelected = Localisation.SelectSeats.ValidationWheelchair

        objSeatPlan.InvalidSeatSelectedMsg = Localisation.SelectSeats.ValidationInvalidSeat

        objSeatPlan.InvalidAreaSelectedMsg = Localisation.SelectSeats.ValidationInvalidArea
        objSeatPlan.PartiallySelectedSofaMsg = Localisation.SelectSeats.ValidationFillSofa

        ' Settings for single gaps between seats
        objSeatPlan.AllowSingleSeatBetweenSeats = InternetTicketingConfigurationService.AllowSeatGapBetweenChosenSeats
        objSeatPlan.AllowSingleSeatBetweenSeatsMsg = Localisation.SelectSeats.ValidationSingleGap
        objSeatPlan.AllowSingleSeatGapFromAisle = InternetTicketingConfigurationService.AllowSeatGapBetweenChosenSeatsAndEndOfRow
        objSeatPlan.AllowSingleSeatGapFromAisleMsg = Localisation.SelectSeats.ValidationSingleGap
        objSeatPlan.AllowSingleSeatGapFromSoldSeats = InternetTicketingConfigurationService.AllowSeatGapBetweenSoldAndChosenSeats
        objSeatPlan.AllowSingleSeatGapFromSoldSeatsMsg = Localisation.SelectSeats.ValidationSingleGapSold

        ' The setting is upper-cased before comparing, so "y" and "Y" both enable it.
        objSeatPlan.SpecialSeatsFollowLogic = Nz(System.Configuration.ConfigurationManager.AppSettings("specialSeatsFollowLogic"), "N").ToString.ToUpper = "Y"

        ' Brought in from cinema
        objSeatPlan.ShowWheelchairSeats = Not _webSeatingSettings.DisplayWheelchairSeatsAsSold
        objSeatPlan.AllowWheelchairSeatPurchase = _webSeatingSettings.AllowWheelchairSeatPurchase
        ' Inverting the setting so as to avoid confusion. The setting now says "Do we allow companion only purchases?",
        ' whereas it used to say "Do wheelchairs have to have companions?". Hence more confusion as you can already NOT purchase
        ' a companion without purchasing a wheelchair.
        objSeatPlan.RequireWheelchairToPurchaseCompanionSeat = Not _webSeatingSettings.AllowPurchaseOfCompanionSeatWithoutWheelchairSeat
        objSeatPlan.RequireWheelchairToPurchaseCompanionSeatMsg = Localisation.SelectSeats.ValidationRequireWheelchairToBuyCompanionSeat
        objSeatPlan.WarnCompanionSeatsRemovedWithWheelchairMsg = Localisation.SelectSeats.WarnCompanionSeatsRemovedWithWheelchair

        ' Warn When Purchasing CompanionSeat Without Wheelchair Seat
        objSeatPlan.WarnCompanionSeatWithoutWheelchairSeat = _webSeatingSettings.WarnWhenPurchasingCompanionSeatWithoutWheelchairSeat
        objSeatPlan.WarnCompanionSeatWithoutWheelchairSeatMsg = Localisation.SelectSeats.WarnWhenPurchasingCompanionSeatWithoutWheelchairSeat

        objSeatPlan.CreateLegacyCompanionSeats = _webSeatingSettings.CreateLegacyCompanionSeats

        objSeatPlan.MsgIncorrectNumOfSeatsSelected = Localisation.SelectSeats.ValidationNumberOfSeats
        objSeatPlan.ValidationMultipleNumberOfSeats = Localisation.SelectSeats.ValidationMultipleNumberOfSeats
        objSeatPlan.AllSeatsAllocatedMsg = Localisation.SelectSeats.ValidationAllSeatsChosen
        objSeatPlan.UnallocatedAreaSelected = Localisation.SelectSeats.ValidationUnallocatedArea
        objSeatPlan.SinglePartiallyFilledSofa = Localisation.SelectSeats.ValidationSinglePartiallyFilledSofa

        objSeatPlan.AreaCategoryNames = New Dictionary(Of String, String)
        objSeatPlan.ChangeAreaGeneric = Localisation.SelectSeats.ValidationChangeAreaGeneric
        objSeatPlan.ChangeAreaSpecific = Localisation.SelectSeats.ValidationChangeAreaSpecific

        objSeatPlan.ShowHouseSeats = InternetTicketingConfigurationService.ShowHouseSeats
        objSeatPlan.ShowPlaceholderSeats = ShowPlaceholderSeats
        objSeatPlan.IncludeSeatName = InternetTicketingConfigurationService.IncludeSeatName
        objSeatPlan.IncludeRowDescription = InternetTicketingConfigurationService.IncludeRowDescription

        objSeatPlan.ShowPlaceHolderSeatsStatus = _webSeatingSettings.ShowPlaceHolderSeatStatus
        objSeatPlan.AllowPartSelectionUnusedSofas = InternetTicketingConfigurationService.AllowPartSeatSelectionForUnusedSofas
        objSeatPlan.AllowPartSelectionUsedSofas = InternetTicketingConfigurationService.AllowPartSeatSelectionForUsedSofas

        objSeatPlan.SeatFirstOrder = False
    End Sub

    Protected Overrides Function GetPagePath() As String
        Return "SelectSeatsDialog.aspx"
    End Function

    Private Sub LogError(message As String, Optional methodName As String = Nothing)
        ' Produces "SelectSeatsDialog (OrderSeats): message", or "SelectSeatsDialog: message" when
        ' no method name is given.
        _logger.LogMessage(String.Format("SelectSeatsDialog{0}: {1}", If(methodName Is Nothing, "", " (" & methodName & ")"), message))
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        InitSeatingControl()

        ' The seat control is built before the time check, so the page still renders when time has
        ' run out. The redirect happens in the browser and targets the parent window, not this
        ' dialog.
        If Not InitCountdownControl() Then
            ClientRedirect(TicketingUrls.GetTimeoutUrl(TimeoutPageModes.Normal, IsPrimaryLanguage, ""))
            Exit Sub
        End If

    End Sub

    Protected Sub ChangeSessionCommand(ByVal sender As Object, ByVal e As CommandEventArgs)
        ' The current session's seats must save before switching. On failure the page re-renders
        ' with ErrorMessage set.
        If Not UpdateSeats() Then Exit Sub

        Dim sessionId As String = CType(e.CommandArgument, String)
        ' With the default end-response behaviour, Response.Redirect ends the response, so nothing
        ' after it in the request runs.
        Response.Redirect(TicketingUrls.GetSelectSeatsPopupUrl(sessionId, True))
    End Sub

    Private Sub ClientRedirect(uri As String)
        ScriptManager.RegisterStartupScript(Me, Me.[GetType](), "redirect-to", "window.parent.location='" + uri + "'", True)
    End Sub

End Class
