Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq
Imports System.Web.Security
Imports Ninject
Imports InternetTicketing.Domain.Services
Imports Vista.Connect
Imports Vista.Connect.Configuration.Ticketing
Imports Vista.Connect.Formatters
Imports Vista.Connect.Loyalty
Imports Vista.Connect.Repositories
Imports Vista.Connect.Services
Imports Vista.Connect.WebClient
Imports Vista.Infrastructure.FormsAuthentication
Imports Vista.Loyalty.Interpreter
Imports Vista.Web
Imports Vista.Web.Repository
Imports InternetTicketing.Infrastructure
Imports InternetTicketing.Domain.Configuration
Imports InternetTicketing.Domain

Partial Public Class visConfirmation
    Inherits OrderPage

#Region "Dependencies"
    ''' <summary>
    ''' Every dependency in this region is resolved from the Ninject kernel once per page instance,
    ''' as the field initialisers run when the page object is constructed.
    ''' </summary>
    Private ReadOnly _logger As Vista.Web.ILogger = DependencyModule.Kernel.Get(Of Vista.Web.ILogger)()

    Private ReadOnly _orderRepository As IOrderRepository = DependencyModule.Kernel.Get(Of IOrderRepository)

    Private ReadOnly _orderTicketRepository As IOrderTicketRepository = DependencyModule.Kernel.Get(Of IOrderTicketRepository)

    Private ReadOnly _orderTicketService As IOrderTicketService = DependencyModule.Kernel.Get(Of IOrderTicketService)

    Private ReadOnly _orderConcessionRepository As IOrderConcessionRepository = DependencyModule.Kernel.Get(Of IOrderConcessionRepository)

    Private ReadOnly _orderDeliveryRepository As IOrderDeliveryRepository = DependencyModule.Kernel.Get(Of IOrderDeliveryRepository)

    Private ReadOnly _cinemaRepository As IReadOnlyRepository(Of Cinema) = DependencyModule.Kernel.Get(Of IReadOnlyRepository(Of Cinema))

    Private ReadOnly _configurationService As IConfigurationService = DependencyModule.Kernel.Get(Of IConfigurationService)

    Private ReadOnly _cinemaService As ICinemaService = DependencyModule.Kernel.Get(Of ICinemaService)

    Private ReadOnly _sessionRepository As ISessionRepository = DependencyModule.Kernel.Get(Of ISessionRepository)

    Protected ReadOnly FormattingService As IFormattingService = DependencyModule.Kernel.Get(Of IFormattingService)

    Private ReadOnly _orderConcessionService As IOrderConcessionService = DependencyModule.Kernel.Get(Of IOrderConcessionService)

    Private ReadOnly _loyaltyMemberRepository As ILoyaltyMemberSessionRepository = DependencyModule.Kernel.Get(Of ILoyaltyMemberSessionRepository)

    Private ReadOnly _filmRepository As IFilmRepository = DependencyModule.Kernel.Get(Of IFilmRepository)

    Private ReadOnly _cinemaOperatorRepository As ICinemaOperatorRepository = DependencyModule.Kernel.Get(Of ICinemaOperatorRepository)

    Private ReadOnly _deliveryMethodRepository As IDeliveryMethodRepository = DependencyModule.Kernel.Get(Of IDeliveryMethodRepository)

    Private ReadOnly _browsingCallbackService As BrowsingCallbackService = DependencyModule.Kernel.Get(Of BrowsingCallbackService)

#End Region

    Private ReadOnly _cartDisplaySettings As ICartDisplaySettings = DependencyModule.Kernel.Get(Of ICartDisplaySettings)
    Private ReadOnly _internetTicketingConfigurationService As IInternetTicketingConfigurationService = DependencyModule.Kernel.Get(Of IInternetTicketingConfigurationService)
    ''' <summary>
    ''' Set in LoadPageRequestValues from the request's booking number, then used by Page_Load to
    ''' look up the order in history.
    ''' </summary>
    Private _vistaBookingNumber As Integer
    ''' <summary>
    ''' Built in LoadDisplayDetails, keyed by each gift-store item found under one of the order's
    ''' deliveries, and read back by GetDeliveryMethodNameForConcession.
    ''' </summary>
    Private _deliveryMethodsForConcessions As IDictionary(Of Vista.Connect.Concession, DeliveryMethod)

#Region "Properties"
    Protected Property HasErrors As Boolean
    Protected Property IsPrintAtHomeEnabled As Boolean

    Protected Property HasSentEmailConfirmation As Boolean
    Protected Property HasSentSmsConfirmation As Boolean
    Protected Property HasSmsConfirmationFailed As Boolean
    Protected Property HasEmailConfirmationFailed As Boolean
    Protected Property ConfirmationMessage As String

    Protected Property HasFailedLoyaltyPointsAccrual As Boolean
    Protected Property IsShowingLoyaltyPointsAccrual As Boolean
    Protected Property IsShowingOrderItemPointsCost As Boolean
    Protected Property IsDisplayingBookingNumber As Boolean

    Protected Property Cinema As Cinema
    Protected Property Order As Vista.Connect.Order
    Protected Property BankDisplayData As WebVPMClientUtility.DisplayData
    Protected Property LoyaltyPointsBalance As LoyaltyPointsAccrual
    Protected Property RowSeatSeparator As String

    Protected Property IsShowingLoyaltyGiftCardBalance As Boolean
    Protected Property LoyaltyGiftCardBalance As Decimal?

    Protected Property DisplayFacebookSendButton As Boolean
    Protected Property DisplayTwitterShareButton As Boolean
    Protected Property TwitterHashTags As IEnumerable(Of String)
    Protected Property HasShippedItems As Boolean
    Protected Property HasElectronicallyDeliveredItems As Boolean
    Protected Property HasPickupRequiredItems As Boolean
    Protected Property CinemaOperators As IEnumerable(Of CinemaOperator)

    Protected Property SessionsSortOrder As BasketSessionsSortOrder

    Protected ReadOnly Property PrintAtHomePdfUrl As String
        Get
            ' In the alternate language the link adds visLang=2 to the query string, so the
            ' print-at-home page opens in that language too.
            Dim url = "visPrintAtHome.aspx"
            If Me.IsAlternateLanguage Then
                url += "?visLang=2"
            End If
            Return url
        End Get
    End Property

#End Region

#Region "Markup Methods"
    Protected Function GetGroupedTicketListForDisplay(tickets As IEnumerable(Of Vista.Connect.Ticket)) As IEnumerable(Of GroupedTicket)
        Return _orderTicketService.GetGroupedTicketList(tickets)
    End Function

    Protected Function GetOrderDetailsColumnClass() As String
        ' The order details grid gets a fifth column only when order item points costs are shown,
        ' and four columns otherwise.
        Return UIUtilities.GetGridColClass(If(Me.IsShowingOrderItemPointsCost, 5, 4))
    End Function

    Protected Function GetTicketFeeForDisplay(ticket As GroupedTicket) As String
        Return TicketFeeDisplayHelper.GetIncludedTicketFeeDescription(ticket.TotalTicketFeeAmountInCentsPerTicket, FormattingService, _configurationService.TicketFeeDisplayMode)
    End Function

    Protected Function GetTicketFeeInCents(ticketType As GroupedTicket) As Integer
        ' In any mode other than Inclusive, Exit Function leaves this variable's default, so the
        ' result is 0; a null per-ticket fee also gives 0.
        Dim ticketFeeAmountInCents As Integer = 0
        If Not _configurationService.TicketFeeDisplayMode = ETicketFeeDisplayMode.Inclusive Then
            Exit Function
        End If
        If Not ticketType.TotalTicketFeeAmountInCentsPerTicket Is Nothing Then
            ticketFeeAmountInCents = ticketType.TotalTicketFeeAmountInCentsPerTicket
        End If
        Return ticketFeeAmountInCents
    End Function

    Protected Function GetTicketPriceInCents(ticketType As GroupedTicket) As Long
        If _configurationService.TicketFeeDisplayMode <> ETicketFeeDisplayMode.Inclusive Then
            Return ticketType.TotalPriceInCents
        End If

        ' In Inclusive mode the included fee is taken out of the price, using the per-ticket fee
        ' times the quantity, with a null fee treated as 0; for example, 3000 cents for 2 tickets
        ' with a 150 cent fee each gives 3000 - 300 = 2700.
        Return ticketType.TotalPriceInCents - If(ticketType.TotalTicketFeeAmountInCentsPerTicket, 0) * ticketType.Quantity
    End Function

    Protected Function GetTotalTicketFeeInCents(order As Vista.Connect.Order) As Integer
        If _configurationService.TicketFeeDisplayMode = ETicketFeeDisplayMode.Inclusive Then
            ' Adds up the fees for every session of the order, and is 0 outside Inclusive mode,
            ' matching the amounts that GetOrderSessionSubtotal removes.
            Return order.Sessions.Sum(Function(session) GetTotalTicketFeeInCentsForSession(session))
        End If
        Return 0
    End Function
    Private Function GetTotalTicketFeeInCentsForSession(session As SessionOrder) As Integer
        Dim totalTicketFeeInCents As Integer = 0
        If Not _configurationService.TicketFeeDisplayMode = ETicketFeeDisplayMode.Inclusive Then
            Return totalTicketFeeInCents
        End If
        ' Sums each ticket's total fee, not its per-ticket fee, with null treated as 0; for
        ' example, tickets with fees of 300, null and 150 give 450.
        totalTicketFeeInCents += session.Tickets.Sum(Function(ticket) If(ticket.TotalTicketFeeAmountInCents Is Nothing, 0, ticket.TotalTicketFeeAmountInCents))
        Return totalTicketFeeInCents
    End Function

    Protected Function GetOrderSessionSubtotal(session As SessionOrder) As Long
        If _configurationService.TicketFeeDisplayMode <> ETicketFeeDisplayMode.Inclusive Then
            Return session.SubtotalInCents
        End If

        ' In Inclusive mode the subtotal leaves out the session's ticket fees, so that subtotal
        ' plus GetTotalTicketFeeInCents comes back to the sessions' SubtotalInCents.
        Return session.SubtotalInCents - GetTotalTicketFeeInCentsForSession(session)
    End Function

    Protected Function GetBookingOverviewColumnClass() As String
        ' Starts from three overview columns and drops one for missing bank display data and one
        ' when loyalty accrual is hidden; with neither present, 3 - 1 - 1 gives a single column.
        Dim columnCount As Integer = 3
        If BankDisplayData Is Nothing Then
            columnCount -= 1
        End If
        If Not IsShowingLoyaltyPointsAccrual Then
            columnCount -= 1
        End If
        Return UIUtilities.GetGridColClass(columnCount)
    End Function

#End Region


#Region "Lifetime Events"
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Each step depends on the one before it: the request values give the cinema and booking
    ''' number, these load the Order, LoadDisplayDetails needs the Order, and the breadcrumb needs
    ''' the Cinema set there.
    ''' </summary>
    Private Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Try
            ' The breadcrumb is hidden before anything else, so it stays hidden when a later step
            ' throws and for shop orders, where SetupBreadcrumbControl returns early.
            Me.BreadcrumbControl.Visible = False
            LoadPageRequestValues()
            LoadOrderFromHistory(Me.txtCinemaID.Value, _vistaBookingNumber)
            LoadDisplayDetails()
            SetupBreadcrumbControl()
            PostConfirmationDetailsToCallback()

            ' This line runs only when every step above completed without throwing, because the
            ' callback step handles its own errors.
            visUtilities.DeleteCookie("visPayment_PaymentSubmitted")
        Catch ex As Exception
            ' Any failure in loading or display setup is logged, and HasErrors is set in place of
            ' the confirmation details, so the exception never reaches the caller.
            _logger.LogMessage(String.Format("Unexpected error displaying confirmation details. Exception: {0}", ex.ToString))
            HasErrors = True
        End Try
    End Sub
#End Region

#Region "Helper Methods"
    Private Sub LoadPageRequestValues()
        ' The cinema ID and booking number must both be present, because together they identify
        ' the order. A missing one throws here, and Page_Load turns that into HasErrors.
        If String.IsNullOrEmpty(Request("cinemaid")) OrElse String.IsNullOrEmpty(Request("bookingnumber")) Then
            Throw New Exception("Missing request fields to identify the order.")
        End If
        Me.txtCinemaID.Value = Request("cinemaid")
        Me.txtTransNo.Value = Request("transno")

        Me.txtCardInVista.Value = Request("txtCardInVista")

        ' The e-mail flag goes through Nz with "N" as its fallback argument. LoadDisplayDetails
        ' still checks the raw request value when deciding whether sending failed.
        Me.txtEmailSent.Value = Vista.Connect.WebClient.Utility.Nz(Request("txtEmailSent"), "N")
        Me.txtSMSSuccess.Value = Request("txtSMSSuccess")

        Me.txtLtyBalances.Value = Request("txtLtyBalances")

        If String.IsNullOrEmpty(Me.txtLtyBalances.Value) Then
            ' Fall back to session if no loyalty balances were passed in the request
            If Not Me.Session("txtLtyBalances") Is Nothing Then
                Me.txtLtyBalances.Value = Me.Session("txtLtyBalances").ToString()
            End If
        End If
        If Not Me.Session("txtCardBalance") Is Nothing Then
            ' Decimal.Parse throws on a session value that is not a decimal number, and that
            ' exception ends the page load in Page_Load's handler.
            Me.LoyaltyGiftCardBalance = Decimal.Parse(Me.Session("txtCardBalance").ToString)
            Me.IsShowingLoyaltyGiftCardBalance = True
        End If

        ' The booking number is passed through InvokeNum before being parsed; Integer.Parse throws
        ' if the result is not an integer.
        _vistaBookingNumber = Integer.Parse(visUtilities.InvokeNum("GET_NUM", Request("bookingnumber")))

        _logger.LogTrace("visConfirmation.aspx", "Load", String.Format("Final order confirmation loaded for Booking Number {0} at Cinema {1}", _vistaBookingNumber, Me.txtCinemaID.Value))
    End Sub

    ''' <summary>
    ''' Fills what the page shows of the completed order besides the order itself: its cinema, how
    ''' the e-mail and SMS went, the loyalty points it earned, the bank's payment details and what
    ''' became of its gift-store items.
    ''' </summary>
    Private Sub LoadDisplayDetails()
        ' Needs the Order loaded by LoadOrderFromHistory, since every value here is read from it
        ' or from its cinema.
        Cinema = _cinemaRepository.GetById(Order.CinemaId)
        IsPrintAtHomeEnabled = _cinemaService.IsCinemaPrintAtHomeAllowed(Cinema)
        IsDisplayingBookingNumber = Order.BookingNumber.HasValue
        RowSeatSeparator = _configurationService.RowSeatSeparator
        SessionsSortOrder = _cartDisplaySettings.BasketSessionsSortOrder

        HasSentEmailConfirmation = txtEmailSent.Value = "Y"
        ' A failure is reported only when the request itself carries "N" and booking confirmation
        ' e-mails are turned on in configuration.
        HasEmailConfirmationFailed = Request("txtEmailSent") = "N" AndAlso _configurationService.SendBookingConfirmationEmails
        ' Two spellings of each outcome are accepted. Any other value, including an empty one,
        ' leaves both the sent and the failed SMS flags False.
        HasSentSmsConfirmation = txtSMSSuccess.Value = "Success" OrElse txtSMSSuccess.Value = "Y"
        HasSmsConfirmationFailed = txtSMSSuccess.Value = "Fail" OrElse txtSMSSuccess.Value = "N"

        LoadLoyaltyPointsBalance()
        ' Accrual is shown only when LoadLoyaltyPointsBalance found a default-type balance, so a
        ' parse failure or empty input hides it.
        IsShowingLoyaltyPointsAccrual = LoyaltyPointsBalance IsNot Nothing
        HasFailedLoyaltyPointsAccrual = Request("txtLtyTimeoutErr") = "Y"

        If WebVPMClientUtility.IsDisplayDataAvailable() Then BankDisplayData = WebVPMClientUtility.GetBankDisplayData()

        DisplayFacebookSendButton = ConfigurationManager.AppSettings("DisplayFacebookSendButton") = "Y"
        DisplayTwitterShareButton = ConfigurationManager.AppSettings("DisplayTwitterShareButton") = "Y"
        If DisplayTwitterShareButton Then TwitterHashTags = GetFilmTwitterHashTagsForOrder()

        ' An order holding both kinds of gift-store item sets both flags.
        HasShippedItems = Order.GiftStoreConcessions.Any(Function(c) Not c.IsElectronicallyDelivered)
        HasElectronicallyDeliveredItems = Order.GiftStoreConcessions.Any(Function(c) c.IsElectronicallyDelivered)
        CinemaOperators = _cinemaOperatorRepository.GetByCinema(Order.CinemaId)
        ' Each delivery's items go by the order's delivery method, those sent by e-mail by the electronic one.
        Dim deliveryMethods = _deliveryMethodRepository.GetAll()
        _deliveryMethodsForConcessions = New Dictionary(Of Vista.Connect.Concession, DeliveryMethod)
        For Each delivery In Order.Deliveries
            For Each item In Order.GiftStoreConcessions.Where(Function(c) c.DeliveryCode = delivery.Code)
                ' An electronically delivered item maps to the first method marked electronic, and
                ' any other item maps to the order's delivery method code. First throws if nothing
                ' matches, and Add throws if the same item is added twice.
                _deliveryMethodsForConcessions.Add(item, deliveryMethods.First(Function(m) If(item.IsElectronicallyDelivered, m.IsElectronic, m.Code = Order.DeliveryMethodCode)))
            Next
        Next
    End Sub

    Private Sub LoadLoyaltyPointsBalance()
        Try
            ' The member's balance types are passed to the parser, and a missing member or balance
            ' list gives it an empty list.
            Dim balanceTypes As New List(Of Vista.Loyalty.Interpreter.BalanceType)

            If Order.LoyaltyMember IsNot Nothing AndAlso Order.LoyaltyMember.BalanceList IsNot Nothing Then
                balanceTypes.AddRange(Order.LoyaltyMember.BalanceList.Cast(Of Vista.Loyalty.Interpreter.BalanceType))
            End If

            If Not String.IsNullOrEmpty(Me.txtLtyBalances.Value) Then
                ' Of all the parsed accruals, only the first with the default balance type is
                ' kept, and Nothing if there is none.
                Me.LoyaltyPointsBalance = BookingConfirmationService.ParseLoyaltyPointsAccrual(Me.txtLtyBalances.Value, balanceTypes).FirstOrDefault(Function(n) n.IsDefaultBalanceType)
            End If
        Catch ex As Exception
            _logger.LogMessage(String.Format("Failed to parse loyalty points accrual. Loyalty Points String: {0}, Exception: {1}", txtLtyBalances.Value, ex.ToString()))
            ' Only an exception of exactly type FormatException is swallowed, leaving the balance
            ' unset. Every other exception is logged here and then rethrown to Page_Load.
            If Not ex.GetType() Is GetType(FormatException) Then
                Throw
            End If
        End Try
    End Sub

    Private Sub LoadOrderFromHistory(cinemaId As String, vistaBookingNumber As Integer)
        Order = _orderRepository.GetOrderHistory(cinemaId, vistaBookingNumber)
        ' Tickets and concessions are loaded onto the same Order object that was returned from
        ' history, before anything reads them.
        _orderTicketRepository.LoadTicketsForOrder(Order)
        _orderConcessionRepository.LoadConcessionsForOrder(Order)

        If Order.IsOnlineShopOrder Then
            ' Deliveries are loaded only for online shop orders. LoadDisplayDetails later reads
            ' them to map gift-store items to delivery methods.
            _orderDeliveryRepository.LoadDeliveriesForOrder(Order)
        End If

        Dim userSessionId = UserSessionService.GetUserSessionId()
        Dim loyaltyMemberContext As ILoyaltyMemberContext = FormsAuthentication.GetLoyaltyMemberContext(userSessionId)
        ' The loyalty member is found through the forms-authentication context of the current user
        ' session and attached to the order, where LoadLoyaltyPointsBalance reads its balance
        ' list.
        _loyaltyMemberRepository.LoadLoyaltyMemberForOrder(Order, loyaltyMemberContext)
    End Sub

    Private Sub SetupBreadcrumbControl()
        Dim selectedUserSeatSelection As Boolean
        If Order.IsOnlineShopOrder Then
            Return
        End If

        Me.BreadcrumbControl.Visible = True
        Dim breadcrumbOptions = UIUtilities.GetBreadcrumbOptions(Cinema, Me.IsPrimaryLanguage)
        ' With manual seat selection turned off, the seating step is always hidden, whatever the
        ' sessions are.
        If Not DirectCast(InternetTicketingConfigurationService, IClientApplicationConfigurationService).EnableManualSeatSelection Then
            breadcrumbOptions.HideSeating = True
        Else
            For Each orderSession In Order.Sessions
                ' Stops at the first session with allocated seating. An order with no sessions
                ' keeps the False default, so the seating step is hidden.
                selectedUserSeatSelection = _sessionRepository.GetSessionForCinema(Convert.ToString(orderSession.Id), Order.CinemaId).IsAllocatedSeating
                If selectedUserSeatSelection Then
                    Exit For
                End If
            Next
            breadcrumbOptions.HideSeating = Not selectedUserSeatSelection
        End If
        Me.BreadcrumbControl.Breadcrumb = New Breadcrumb(Breadcrumb.Step.Confirmation, breadcrumbOptions)
    End Sub

    Private Function GetFilmTwitterHashTagsForOrder() As IEnumerable(Of String)
        Dim twitterHashTags As ICollection(Of String) = New Collection(Of String)()
        If Order.Sessions IsNot Nothing Then
            For Each orderSession In Order.Sessions
                ' Each session adds one tag, the film's Twitter tag when it is not blank and
                ' otherwise the session's film name, so two sessions of one film add it twice.
                Dim film = _filmRepository.GetFilmForScheduledFilm(Order.CinemaId, orderSession.ScheduledFilmId)
                If Not film Is Nothing AndAlso Not String.IsNullOrWhiteSpace(film.TwitterTag) Then
                    twitterHashTags.Add(film.TwitterTag)
                Else
                    twitterHashTags.Add(orderSession.FilmName)
                End If
            Next
        End If
        Return twitterHashTags
    End Function

    Protected Overrides Function GetPagePath() As String
        Return "visConfirmation.aspx"
    End Function

    Protected Function GetDeliveryMethodNameForConcession(concession As Vista.Connect.Concession) As String
        ' The indexer throws KeyNotFoundException for a concession not recorded in
        ' LoadDisplayDetails, for example one whose delivery code matches none of the order's
        ' deliveries.
        Dim deliveryMethod As DeliveryMethod = _deliveryMethodsForConcessions(concession)
        Return deliveryMethod.GetDisplayName.GetTranslation(Me.IsPrimaryLanguage)
    End Function

    Private Sub PostConfirmationDetailsToCallback()
        Try
            ' A callback failure is only logged. It does not set HasErrors, so the confirmation is
            ' still shown.
            _browsingCallbackService.PostPurchaseConfirmationCallback(Me.Order)
        Catch ex As Exception
            _logger.LogMessage(String.Format("An error occurred while attempting to post confirmation details to the callback URL. Exception: {0}", ex.ToString))
        End Try
    End Sub

    Protected Function GetFullLocationForSession(orderSession As SessionOrder) As String
        Dim screenName = orderSession.GetDisplayScreenName.GetTranslation(Me.IsPrimaryLanguage)

        If Me.InternetTicketingConfigurationService.DisplayCinemaInCart Then
            ' With DisplayCinemaInCart on, the session's operator long name goes before the screen
            ' name, as in "LongName - Screen"; with no match or a blank name, only the screen name
            ' is returned.
            Dim cinemaOperator = Me.CinemaOperators.FirstOrDefault(Function(c) c.OperatorCode = orderSession.CinemaOperatorCode)
            If cinemaOperator IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(cinemaOperator.LongName) Then
                Return cinemaOperator.LongName & " - " & screenName
            End If
        End If

        Return screenName
    End Function

#End Region
End Class
