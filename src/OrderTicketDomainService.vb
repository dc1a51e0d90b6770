' Adds tickets to a web client order for one cinema session, books them at the cinema through the
' order's own OrderTickets call, and then reloads the domain order so callers see the result.
' OrderTicketDomainService works on the shared WebClientOrder property, which must be set before
' any public entry point runs. A ticket request goes through these steps: validate, optionally
' clear the session's tickets, add the tickets in memory and persist them, order them at the
' cinema, remove the new tickets again on failure, and finally reload the order and its tickets.
' OrderUtilities stamps client identity and cinema onto the order before sales server calls, and
' the small result classes carry the validation outcomes back to callers.
Imports Vista.Connect.Loyalty
Imports InternetTicketing.Domain.Services
Imports Ninject
Imports System.Text
Imports Vista.Connect.Services
Imports Vista.Connect.Repositories
Imports Vista.Connect.Configuration
Imports Vista.Connect.SalesServerClient
Imports Vista.Connect.WebClient
Imports Vista.Connect.SalesWs
Imports Vista.Connect
Imports Vista.Web

''' <summary>
''' Every public operation reads and mutates the same WebClientOrder instance, so calls on one
''' service instance act on one order.
''' </summary>
Public Class OrderTicketDomainService

    Private ReadOnly _orderTicketsValidationService As IOrderTicketsValidationService
    Private ReadOnly _orderTicketService As IOrderTicketService
    Private ReadOnly _voucherService As IVoucherService
    Private ReadOnly _orderRepository As IOrderRepository
    Private ReadOnly _orderTicketRepository As IOrderTicketRepository
    Private ReadOnly _dynamicTicketAvailabilityService As IDynamicTicketAvailabilityService
    Private ReadOnly _configService As IConfigurationService

    Private ReadOnly _clientConfigService As IClientApplicationConfigurationService
    Private ReadOnly _orderUtilities As OrderUtilities

    Private ReadOnly _vssClientFactory As IVSSClientFactory
    ''' <summary>
    ''' Created on first use by SetupSalesServerClient and reused by every later call on this
    ''' instance; the cinema passed on that first call decides which client the factory builds.
    ''' </summary>
    Private _vssClient As visVSSProxy.IVSSClient

    Private ReadOnly _seatingSettings As IConnectSeatingSettings

    Private ReadOnly _internetTicketConfigurationService As IInternetTicketingConfigurationService

    Private ReadOnly _ticketPriceFeeRepository As ITicketPriceFeeRepository

    ''' <summary>
    ''' This property can be set by a subclass if the subclass should use a special WebClientOrder; for example
    ''' in the ChangeSeats domain class we use a special subclass of WebClient.Orders (i.e., ChangeSeatsWebClientOrder)
    ''' that should be used when calling the WebClient order methods AddSelectedSeats and OrderTickets.
    ''' </summary>
    Public Property WebClientOrder() As Vista.Connect.WebClient.Order

    ''' <summary>
    ''' Stores the injected collaborators and builds its own OrderUtilities from the client
    ''' configuration, so both share the same client identity settings.
    ''' </summary>
    Public Sub New(ByVal orderTicketsValidationService As IOrderTicketsValidationService, _
                   ByVal orderTicketService As IOrderTicketService, _
                   ByVal voucherService As IVoucherService, _
                   ByVal orderRepository As IOrderRepository, _
                   ByVal orderTicketRepository As IOrderTicketRepository, _
                   ByVal dynamicTicketAvailabilityService As IDynamicTicketAvailabilityService, _
                   ByVal configService As IConfigurationService, _
                   ByVal clientConfigService As IClientApplicationConfigurationService, _
                   ByVal vssClientFactory As IVSSClientFactory, _
                   ByVal seatingSettings As IConnectSeatingSettings, _
                   ByVal internetTicketConfigurationService As IInternetTicketingConfigurationService, _
                    ByVal ticketPriceFeeRepository As ITicketPriceFeeRepository)

        _orderTicketsValidationService = orderTicketsValidationService
        _orderTicketService = orderTicketService
        _voucherService = voucherService
        _orderRepository = orderRepository
        _orderTicketRepository = orderTicketRepository
        _dynamicTicketAvailabilityService = dynamicTicketAvailabilityService
        _configService = configService
        _clientConfigService = clientConfigService
        _vssClientFactory = vssClientFactory
        _seatingSettings = seatingSettings
        _internetTicketConfigurationService = internetTicketConfigurationService
        _ticketPriceFeeRepository = ticketPriceFeeRepository
        _orderUtilities = New OrderUtilities(clientConfigService)
    End Sub

    ''' <summary>
    ''' Returns a result whose error is set when validation or cinema booking fails. A validation
    ''' failure returns before the order is touched further, while a booking failure still reloads
    ''' the order and updates the version tracker. When order is Nothing on entry it is loaded by
    ''' the web order's user id and handed back through ByRef.
    ''' </summary>
    Public Function OrderTickets(ByRef order As Vista.Connect.Order, _
                                 selectedTickets As List(Of TicketData), _
                                 session As Vista.Connect.Session, _
                                 loyaltyMemberContext As Loyalty.ILoyaltyMemberContext, _
                                 clientOrderVersionTracker As IClientOrderVersionTracker, _
                                 cinema As Cinema, _
                                 replaceOrderedTickets As Boolean, _
                                 orderHasSeatReservations As Boolean) As ValidationResult(Of OrderTicketsResult)

        ' Guards every later use of WebClientOrder, including the setup call on the next line.
        EnsureWebClientOrderIsLoaded()

        ' Setting CinemaID here also lets RemoveAnyLoyaltyMembershipItemsFromOrder get past its
        ' empty-CinemaID check when cinema.ID is non-empty.
        _orderUtilities.SetupOrderForVss(WebClientOrder, cinema.ID)

        ' Loyalty membership concessions are stripped before validation, so ticket validation sees
        ' the order without them.
        RemoveAnyLoyaltyMembershipItemsFromOrder()

        Dim result As New ValidationResult(Of OrderTicketsResult)
        'add tickets to the order in memory

        Dim addTicketsResult As ValidationResult(Of AddTicketsToOrderValidationResult) = _orderTicketsValidationService.ValidateAddTicketsToOrder(selectedTickets,
                                                                                                                                                    session,
                                                                                                                                                    WebClientOrder,
                                                                                                                                                    cinema,
                                                                                                                                                    loyaltyMemberContext)
        ' On this early return the caller's order is neither reloaded nor version-tracked; only
        ' the loyalty item removal has been persisted.
        If Not addTicketsResult.IsValid Then
            result.ValidationError = New OrderTicketsResult With {.AddTicketsToOrderResult = addTicketsResult.ValidationError}
            Return result
        End If

        ' The second argument to RemoveTicketsFromOrder means "only status New". For example,
        ' replaceOrderedTickets=True with orderHasSeatReservations=False removes every ticket in
        ' the session, while orderHasSeatReservations=True removes only New ones. Either way the
        ' session was just cleared, so AddTicketsToOrder is told not to cancel it again.
        Dim cancelExistingTickets As Boolean = True
        If orderHasSeatReservations OrElse replaceOrderedTickets Then
            'Remove all the ordered tickets in the current session, removing existing seat reservations.
            RemoveTicketsFromOrder(session.SessionId, orderHasSeatReservations)
            cancelExistingTickets = False
        End If

        ' Cancellation setup inside here uses session.CinemaId, whereas the order was stamped
        ' above with cinema.ID.
        AddTicketsToOrder(selectedTickets, session.SessionId, session.CinemaId, Me.WebClientOrder, cancelExistingTickets)

        'order tickets on the server, releasing the reservations in memory at the same time
        Dim orderTicketsResponse As ValidationResult(Of OrderTicketsAtCinemaResult) = OrderTicketsAtCinema(cinema, session, replaceOrderedTickets, orderHasSeatReservations)
        ' Only tickets with status New for this session are removed, so tickets booked earlier
        ' survive a failed booking; execution then falls through to the reload below.
        If Not orderTicketsResponse.IsValid Then
            RemoveNewTicketsFromOrder(session.SessionId)
            result.ValidationError = New OrderTicketsResult With {.OrderTicketsAtCinemaResult = orderTicketsResponse.ValidationError}
        End If

        ' The reload runs on both success and booking failure, so the caller's order mirrors
        ' whatever was persisted, including a rollback.
        If order Is Nothing Then
            order = _orderRepository.GetByUserSessionId(Me.WebClientOrder.UserId)
        Else
            _orderRepository.ReloadOrder(order)
        End If

        _orderTicketRepository.LoadTicketsForOrder(order)

        ' Taken after the reload so the tracked time matches the order state just returned.
        clientOrderVersionTracker.SetClientOrderLastUpdatedTime(order.LastUpdatedTime)

        Return result
    End Function

    ''' <summary>
    ''' Adds the passed in seats to the order in SalesServer memory. This will support multiple seats, however
    ''' since the C2P seating plan control only supports selecting one seat we're able to limit this to just one.
    ''' </summary>
    Public Sub AddTicketsToOrder(selectedTickets As List(Of TicketData), sessionId As Integer, cinemaId As String, ByVal order As Vista.Connect.WebClient.Order, Optional ByVal cancelExistingTickets As Boolean = True)
        ' Preconditions: a non-null order and a non-empty ticket list, otherwise an argument
        ' exception is thrown before anything changes.
        If order Is Nothing Then
            Throw New ArgumentNullException("order")
        End If

        If selectedTickets Is Nothing Then
            Throw New ArgumentNullException("selectedTickets")
        End If

        If Not selectedTickets.Any() Then
            Throw New ArgumentException("'selectedTickets' contains no elements")
        End If

        'Ensure that we cancel any tickets currently existing against the order, currently only cancel tickets for the current session id.
        If cancelExistingTickets Then
            ' A cancel happens only when the order already has a cinema and already contains this
            ' session; a fresh order skips it. CancelExistingSessionTickets throws if the cancel
            ' or its persist fails.
            If order.CinemaID <> "" AndAlso order.Sessions.Session(sessionId) IsNot Nothing Then
                CancelExistingSessionTickets(order, sessionId, cinemaId)
            End If
        End If

        'This is set to "Y" for two key reasons:
        '1. The renmelia site uses a different seating plan control than the windows client which will already have allocated seats assigned to the tickets.
        '2. It stops VSS from attempting to autoallocate seats on booking or adding tickets for schemes that have the auto-allocate property set.
        order.UserSelectedSeating = True

        ' Sessions.Add returning Nothing is treated as fatal, since the tickets have no session to
        ' go into.
        Dim objSession As Vista.Connect.WebClient.Session = order.Sessions.Add(sessionId)
        If objSession Is Nothing Then
            Throw New Exception(String.Format("Could not add session ({0}) to the order", sessionId))
        End If

        ' OrderTicketsAtCinema reads CurrentSessionID to find the session to book, so this must be
        ' set before booking.
        order.CurrentSessionID = sessionId

        ' Adding tickets persists the order once at the end of AddTicketsToSession.
        AddTicketsToSession(selectedTickets, objSession, order)
    End Sub

    ''' <summary>
    ''' Removes every ticket anywhere in the web order whose current barcode equals the voucher
    ''' code, then reloads the domain order and its tickets in place.
    ''' </summary>
    Public Sub RemoveVoucherTicket(voucherCode As String, order As Vista.Connect.Order, cinema As Cinema, session As Vista.Connect.Session)
        Dim vouchersToRemove = WebClientOrder.AllTickets _
            .Where(Function(t) t.CurrentBarcode = voucherCode) _
            .ToList()

        Dim outcome As String = Nothing

        Dim ReturnCode As Integer = WebClientOrder.RemoveTickets(vouchersToRemove, outcome, True)

        ' The Integer return code is used as a Boolean: zero passes and any non-zero code throws
        ' with the outcome text.
        If ReturnCode Then
            Throw New Exception(String.Format("RemoveTickets failed with return code: {0}, and outcome: {1}.", ReturnCode, outcome))
        End If

        _orderRepository.ReloadOrder(order)
        _orderTicketRepository.LoadTicketsForOrder(order)
    End Sub

    ''' <summary>
    ''' Adds the ticket a gift voucher redeems to the session and books it at the cinema. The barcode
    ''' is cased as the voucher text format says; a voucher with a PIN needs the right PIN. On
    ''' success the order is reloaded in place and the response carries the added ticket.
    ''' </summary>
    Public Function AddVoucherTicketFromBarcode(voucherBarcode As String, order As Vista.Connect.Order, cinema As Cinema, session As Vista.Connect.Session, loyaltyMemberContext As Loyalty.ILoyaltyMemberContext, voucherPIN As String) As AddVoucherTicketToOrderResponse
        ' Fails with an exception rather than a validation result when no web order is loaded,
        ' even before the barcode is checked.
        EnsureWebClientOrderIsLoaded()
        Dim response As New AddVoucherTicketToOrderResponse()
        If String.IsNullOrWhiteSpace(voucherBarcode) Then
            response.ValidationError = New AddVoucherTicketToOrderValidationResult With {.VoucherBarcodeIsEmpty = True}
            Return response
        End If

        ' The same trimmed and case-formatted barcode is used for validation, the PIN checks, the
        ' new ticket and the final lookup, so all of them compare the same text.
        Dim barcode As String = GetFormattedVoucherBarcode(voucherBarcode.Trim())
        Dim voucherResult = _voucherService.ValidateVoucherBarcode(barcode, session, order)
        If Not voucherResult.IsValid Then
            response.ValidationError = New AddVoucherTicketToOrderValidationResult With {.VoucherValidationResult = voucherResult}
            Return response
        End If
        ' A missing PIN sets only VoucherTicketRequriesPIN, while a wrong PIN sets that flag and
        ' IncorrectVoucherPIN. Because of this order, an empty PIN never reaches IsCorrectPIN.
        If _voucherService.RequiresPIN(barcode) AndAlso String.IsNullOrEmpty(voucherPIN) Then
            response.ValidationError = New AddVoucherTicketToOrderValidationResult With {.VoucherTicketRequriesPIN = True}
            Return response
        End If
        If _voucherService.RequiresPIN(barcode) AndAlso Not _voucherService.IsCorrectPIN(barcode, voucherPIN) Then
            response.ValidationError = New AddVoucherTicketToOrderValidationResult With {.VoucherTicketRequriesPIN = True, .IncorrectVoucherPIN = True}
            Return response
        End If

        ' The voucher always yields exactly one ticket of the type the voucher service returns for
        ' this session.
        Dim voucherTicket As TicketData = MapTicketTypeToTicketData(_voucherService.GetVoucherTicketType(barcode, session))
        voucherTicket.Qty = 1
        voucherTicket.IsSeatAllocationOn = session.IsAllocatedSeating
        voucherTicket.VoucherBarcode = barcode
        voucherTicket.VoucherPIN = voucherPIN
        ' Validation covers the session's existing tickets plus the voucher ticket, so session
        ' limits apply to the combined total, but only the voucher ticket is added below.
        Dim ticketsForSession As New List(Of TicketData)(MapTicketListToTicketDataList(order.GetTicketsForSession(session)))
        ticketsForSession.Add(voucherTicket)
        Dim addTicketsResult = _orderTicketsValidationService.ValidateAddTicketsToOrder(ticketsForSession, session, WebClientOrder, cinema, loyaltyMemberContext)
        If Not addTicketsResult.IsValid Then
            response.ValidationError = New AddVoucherTicketToOrderValidationResult With {.AddTicketsToOrderValidationResult = addTicketsResult}
            Return response
        End If

        _orderUtilities.SetupOrderForVss(WebClientOrder, cinema.ID)
        ' cancelExistingTickets is False so the session's already ordered tickets stay on the
        ' order.
        AddTicketsToOrder(New List(Of TicketData) From {voucherTicket}, session.SessionId, session.CinemaId, WebClientOrder, False)
        ' Books with no replacement and no prior seat reservations.
        Dim bookingResult = OrderTicketsAtCinema(cinema, session, False, False)
        ' Only a loyalty-login failure gets its own message; every other booking failure reason is
        ' reported as insufficient tickets remaining.
        If Not bookingResult.IsValid Then
            RemoveNewTicketsFromOrder(session.SessionId)
            response.ValidationError = New AddVoucherTicketToOrderValidationResult With {
                .VoucherValidationResult = New ValidationResult(Of VoucherBarcodeValidationResult) With {
                    .ValidationError = New VoucherBarcodeValidationResult With {.UserFriendlyErrorMessage = If(bookingResult.ValidationError.LoyaltyTicketRequiresMemberLogin,
                        InternetTicketing.Infrastructure.Localisation.SelectTickets.MustLoginToUseVoucherTicket, InternetTicketing.Infrastructure.Localisation.SelectTickets.InsufficientTicketsRemainingForSession)}}}
            Return response
        End If

        _orderRepository.ReloadOrder(order)
        _orderTicketRepository.LoadTicketsForOrder(order)
        ' Last picks the final voucher ticket with this barcode after the reload and throws if
        ' none matches.
        response.VoucherTicketAddedToOrder = order.VoucherTickets.Last(Function(t) t.VoucherBarcode = barcode)
        Return response
    End Function

    ''' <summary>
    ''' Builds one ticket from a session ticket type without setting Qty. Both loyalty flags are
    ''' True exactly when LoyaltyRecognitionId is non-empty, a missing points cost becomes 0, and
    ''' the fee is the total for the configured sales channel.
    ''' </summary>
    Function MapTicketTypeToTicketData(ticketType As SessionTicketType) As TicketData
        Dim ticket = New TicketData() With {
            .TicketType = ticketType.TicketTypeCode,
            .AreaCategorySequenceNumber = ticketType.AreaCategorySequence,
            .LoyaltyRecognitionId = ticketType.LoyaltyRecognitionId,
            .LoyaltyRecognitionSequence = ticketType.LoyaltyRecognitionSequenceNumber,
            .LoyaltyBalanceTypeId = ticketType.LoyaltyBalanceTypeId,
            .LoyaltyPointsCost = ticketType.LoyaltyPointsCost.GetValueOrDefault(),
            .IsLoyaltyReward = Not String.IsNullOrEmpty(ticketType.LoyaltyRecognitionId),
            .IsLoyaltyAdjustedPrice = Not String.IsNullOrEmpty(ticketType.LoyaltyRecognitionId),
            .TicketPriceCents = ticketType.PriceInCents,
            .TicketDescription = ticketType.Description,
            .TicketDescriptionAlt = ticketType.DescriptionAlt,
                .MMCProviderName = ticketType.ThirdPartyMembershipName,
                .IsDynamicallyPriced = ticketType.IsDynamicallyPriced,
                .TotalTicketFeeInCents = ticketType.GetTotalTicketFeeAmountInCents(_internetTicketConfigurationService.SalesChannel)
        }
        Return ticket
    End Function

    ''' <summary>
    ''' Collapses tickets into grouped lines and derives a per-ticket price by dividing the group
    ''' total by its quantity, rounded by CLng to the nearest even value on a tie. For example, 1665
    ''' cents over 2 tickets gives 832.5, which becomes 832, and 2500 over 3 gives 833.
    ''' </summary>
    Function MapTicketListToTicketDataList(tickets As IEnumerable(Of Vista.Connect.Ticket)) As IEnumerable(Of TicketData)
        Dim groupedTickets As IEnumerable(Of GroupedTicket) = _orderTicketService.GetGroupedTicketList(tickets)

        Dim ticketDataList As New List(Of TicketData)

        For Each ticket As GroupedTicket In groupedTickets
            Dim data = New TicketData() With {
                .TicketType = ticket.TicketTypeCode,
                .Qty = ticket.Quantity,
                .TicketPriceCents = CLng(ticket.TotalPriceInCents / ticket.Quantity),
                .IsSeatAllocationOn = ticket.IsAllocatedSeat,
                .VoucherBarcode = ticket.VoucherBarcode,
                .VoucherPIN = ticket.VoucherPIN,
                .MMCProviderName = ticket.ThirdPartyMembershipName,
                .MemberTicketCardNumber = ticket.ThirdPartyMemberCardNumber,
                .MemberTicketBirthday = Date.MinValue,
                .TicketDescription = ticket.Description,
                .TicketDescriptionAlt = ticket.DescriptionAlt,
                .TotalTicketFeeInCents = ticket.TotalTicketFeeAmountInCentsPerTicket
            }

            ticketDataList.Add(data)
        Next

        Return ticketDataList
    End Function

    ''' <summary>
    ''' Builds the seat string as a leading count followed by four fields per seat, all
    ''' pipe-delimited with a closing pipe. For example, two seats give "|2|a|n|r|c|a|n|r|c|". The
    ''' seats sequence is enumerated twice, once for Count and once for the loop.
    ''' </summary>
    Sub SetSelectedSeats(session As Vista.Connect.Session, seats As IEnumerable(Of SeatData))
        Dim sb As New StringBuilder()
        sb.Append(String.Format("|{0}", seats.Count))

        For Each seat In seats
            With seat
                sb.Append(String.Format("|{0}|{1}|{2}|{3}", .AreaCategoryCode, .AreaNumber, .RowIndex, .ColumnIndex))
            End With
        Next
        sb.Append("|")

        WebClientOrder.SetSelectedSeats(session.SessionId, sb.ToString, Nothing)
    End Sub

    ''' <summary>
    ''' Opens a sales server transaction through the lazily created client and returns its temporary
    ''' id for later calls such as ReserveSeats.
    ''' </summary>
    Function StartNewSalesServerTransaction(cinema As Cinema) As String
        SetupSalesServerClient(cinema)
        Dim transactionResponse As visVSSProxy.TransNewResponse = _vssClient.TransNew()
        Return transactionResponse.TempTransactionId
    End Function

    ''' <summary>
    ''' The release flag is sent as "Y" or "N", and the result is judged only from the response's
    ''' return code.
    ''' </summary>
    Public Function ReserveSeats(tempTransactionId As String, cinema As Cinema, session As Vista.Connect.Session, seatData As String, releaseExistingSeatReservations As Boolean) As ValidationResult(Of ReserveSeatsAtCinemaResult)
        SetupSalesServerClient(cinema)
        Dim response As visVSSProxy.ReserveSeatsVSSResponse = _vssClient.ReserveSeats(tempTransactionId, _
                                                                                     session.SessionId, _
                                                                                     seatData, _
                                                                                     IIf(releaseExistingSeatReservations, "Y", "N").ToString())
        Return _orderTicketsValidationService.ValidateReserveSeatsAtCinemaResult(response.ReturnCode)
    End Function

    ''' <summary>
    ''' Used as the rollback after a failed booking: it removes only tickets with status New from
    ''' the session.
    ''' </summary>
    Public Sub RemoveNewTicketsFromOrder(sessionId As Integer)
        RemoveTicketsFromOrder(sessionId, True)
    End Sub

    ''' <summary>
    ''' Does nothing when the session is not on the order. Otherwise it removes the tickets, throws
    ''' on any non-zero code, and persists, throwing if the persist fails.
    ''' </summary>
    Public Sub RemoveTicketsFromOrder(sessionId As Integer, onlyRemoveTicketsWithStatusNew As Boolean)
        If WebClientOrder.Sessions.Session(sessionId) Is Nothing Then
            Return
        End If

        Dim outcome As String = Nothing
        Dim returnCode As Integer = WebClientOrder.RemoveTickets(sessionId, onlyRemoveTicketsWithStatusNew, outcome)
        If returnCode Then
            Throw New Exception("Error Removing Tickets which could not be ordered.")
        End If

        Dim persisted = WebClientOrder.PersistOrder(outcome)
        If Not persisted Then
            Throw New Exception("Error persisting order. There may be a problem connecting to, querying, or updating the VISTAIT database.")
        End If
    End Sub

    ''' <summary>
    ''' Every public entry point that touches the web order depends on this check or on
    ''' WebClientOrder being non-null.
    ''' </summary>
    Private Sub EnsureWebClientOrderIsLoaded()
        If WebClientOrder Is Nothing Then
            Throw New Exception("There was a problem getting your local Order. There may be a problem connecting to or querying the main information database (VISTAIT).")
        End If
    End Sub

    ''' <summary>
    ''' Books the session named by WebClientOrder.CurrentSessionID rather than the session argument,
    ''' so AddTicketsToOrder must run first. On failure nothing is persisted and the validation
    ''' result is returned. On success the order is persisted, and a persist failure throws.
    ''' </summary>
    Private Function OrderTicketsAtCinema(cinema As Cinema, session As Vista.Connect.Session, replaceOrderedTickets As Boolean, orderHasSeatReservations As Boolean) As ValidationResult(Of OrderTicketsAtCinemaResult)
        Dim webClientTransactionSession = GetCurrentSession(WebClientOrder)

        ' Computed per booking because it depends on the cinema's sofa setting.
        Dim skipAutoAllocateSeats = IsSkippingSeatAutoAllocation(cinema.ID)
        '██████████████████████████████████
        '███ Order Tickets and Commit! ███
        '██████████████████████████████████

        Dim outcome As String = Nothing
        Dim returnCode = WebClientOrder.OrderTickets(webClientTransactionSession.SessionId, skipAutoAllocateSeats, replaceOrderedTickets, orderHasSeatReservations, outcome)
        Dim orderTicketResult = _orderTicketsValidationService.ValidateOrderTicketsAtCinemaResult(returnCode, webClientTransactionSession, outcome)

        If Not orderTicketResult.IsValid Then

            ' Only the dynamic-ticket-unavailable failure refreshes availability for the session,
            ' so later requests see current dynamic ticket availability.
            If orderTicketResult.ValidationError.DynamicTicketUnavailableForSale Then
                ' Validating if dynamic price is still available
                _dynamicTicketAvailabilityService.RefreshTicketAvailabilityForSession(cinema, session)
            End If

            Return orderTicketResult
        End If

        Dim persisted As Boolean = WebClientOrder.PersistOrder(outcome)
        If Not persisted Then
            Throw New Exception(String.Format("Error persisting order. There may be a problem connecting to, querying, or updating the VISTAIT database. Outcome: {0}", outcome))
        End If

        Return orderTicketResult
    End Function

    ''' <summary>
    ''' Returns True only when DisplaySofaSeats is on, the cinema has sofas enabled, and
    ''' AutomateSeatSelectionForSofaSeating is off. Because of AndAlso, the database lookup runs
    ''' only when DisplaySofaSeats is on.
    ''' </summary>
    Private Function IsSkippingSeatAutoAllocation(currentCinemaId As String) As Boolean
        Dim skipAutoAllocateSeats = _seatingSettings.DisplaySofaSeats AndAlso IsCinemaSofaEnabled(currentCinemaId)
        If _seatingSettings.AutomateSeatSelectionForSofaSeating Then
            skipAutoAllocateSeats = False
        End If

        Return skipAutoAllocateSeats
    End Function

    ''' <summary>
    ''' Any exception, including a missing table or row, is treated as "N". The comparison
    ''' uppercases the value, so "y" also counts as enabled.
    ''' </summary>
    Private Shared Function IsCinemaSofaEnabled(cinemaId As String) As Boolean
        Dim isFound As String
        Dim sofaEnabled As String
        Try
            Dim dataService As DataServices = visUtilities.GetDataServices()
            Using dsCinemaSofaSetting = dataService.GetCinemaSofaSetting(cinemaId, isFound)
                sofaEnabled = dsCinemaSofaSetting.Tables(0).Rows(0).Field(Of String)("Cinema_strIsSofaEnabled")
                If sofaEnabled Is Nothing Then
                    sofaEnabled = "N"
                End If
            End Using
        Catch ex As Exception
            sofaEnabled = "N"
        End Try

        Return sofaEnabled.ToUpper() = "Y"
    End Function

    ''' <summary>
    ''' Returns Nothing when CurrentSessionID is not a session on the order.
    ''' </summary>
    Private Function GetCurrentSession(ByVal order As Vista.Connect.WebClient.Order) As Vista.Connect.WebClient.Session
        Return order.Sessions.Session(order.CurrentSessionID)
    End Function

    ''' <summary>
    ''' Looks up the client's loyalty card item id and removes every concession with that id,
    ''' persisting only when at least one was found. It returns early when there is no order,
    ''' cinema, or concessions.
    ''' </summary>
    Private Sub RemoveAnyLoyaltyMembershipItemsFromOrder()
        Dim outcome As String = String.Empty
        Dim dataService As DataServices = visUtilities.GetDataServices()

        If WebClientOrder Is Nothing Then Return
        If String.IsNullOrEmpty(WebClientOrder.CinemaID) Then Return
        If WebClientOrder.Concessions Is Nothing Then Return
        If WebClientOrder.Concessions.Count = 0 Then Return

        Dim loyaltyCardItemID As String

        Using loyaltyCardItemDataSet As DataSet = dataService.GetLoyaltyCardItem(_clientConfigService.ClientId, outcome)
            ' With no loyalty card item configured there is nothing to match, so the order is left
            ' unchanged.
            If Not DataServices.HasRows(loyaltyCardItemDataSet) Then Return
            loyaltyCardItemID = loyaltyCardItemDataSet.Tables(0).Rows(0).Field(Of String)("Item_strID")
            If loyaltyCardItemID Is Nothing Then
                loyaltyCardItemID = String.Empty
            End If
        End Using

        ' A Nothing item id was turned into an empty string above, so the comparison never
        ' involves Nothing.
        Dim loyaltyItems = WebClientOrder.Concessions.Cast(Of Vista.Connect.WebClient.Concession).Where(Function(c) c.Item_strItemId = loyaltyCardItemID).ToList

        If loyaltyItems.Any Then
            WebClientOrder.Concessions.RemoveByItemID(loyaltyCardItemID)
            WebClientOrder.PersistOrder(outcome)
        End If
    End Sub

    ''' <summary>
    ''' Stamps the order for the sales server, then cancels the session's tickets. A non-zero return
    ''' code or a failed persist throws with the outcome text as the message.
    ''' </summary>
    Private Sub CancelExistingSessionTickets(ByVal order As Vista.Connect.WebClient.Order, ByVal sessionId As Integer, ByVal cinemaId As String)
        Dim outcome As String = Nothing

        _orderUtilities.SetupOrderForVss(order, cinemaId)

        Dim returnCode As Integer = order.CancelSession(sessionId, False, outcome)

        If returnCode = 0 Then
            If Not order.PersistOrder(outcome) Then
                Throw New Exception(outcome)
            End If
        Else
            Throw New Exception(outcome)
        End If
    End Sub

    ''' <summary>
    ''' NoSeat and InsufficientPoints stop the loop with an exception. Success, SeatTaken, Warning
    ''' and any other return value let it continue. The order is persisted once after all tickets,
    ''' so a throw mid-loop leaves earlier additions unpersisted.
    ''' </summary>
    Private Shared Sub AddTicketsToSession(selectedTickets As List(Of TicketData), objSession As Vista.Connect.WebClient.Session, ByVal order As Vista.Connect.WebClient.Order)
        Dim outcome As String = Nothing
        For Each ticket In selectedTickets
            Dim addReturn = objSession.Tickets.AddTicket(ticket)

            Select Case addReturn
                Case Tickets.AddReturn.NoSeat
                    Throw New Exception("Could not add tickets to order.")
                Case Tickets.AddReturn.InsufficientPoints
                    Throw New InsufficientLoyaltyPointsException
                Case Tickets.AddReturn.Success
                Case Tickets.AddReturn.SeatTaken
                Case Tickets.AddReturn.Warning
            End Select
        Next

        If Not order.PersistOrder(outcome) Then
            Throw New Exception(String.Format("Could not save order: {0}", outcome))
        End If
    End Sub

    ''' <summary>
    ''' The configured format decides the casing. ToUpper and ToLower use the current culture, and
    ''' any format not listed returns the text unchanged.
    ''' </summary>
    Private Function GetFormattedVoucherBarcode(voucherBarcodeText As String) As String
        Select Case _configService.VoucherTextFormat
            Case VoucherTextFormat.BarcodeTextTypeAsEntered
                Return voucherBarcodeText
            Case VoucherTextFormat.BarcodeTextTypeUpper
                Return voucherBarcodeText.ToUpper()
            Case VoucherTextFormat.BarcodeTextTypeLower
                Return voucherBarcodeText.ToLower()
        End Select


        Return voucherBarcodeText
    End Function

    ''' <summary>
    ''' Only the first call creates the client; later cinemas reuse it.
    ''' </summary>
    Private Sub SetupSalesServerClient(cinema As Cinema)
        If _vssClient Is Nothing Then
            _vssClient = _vssClientFactory.Create(cinema)
        End If
    End Sub
End Class

''' <summary>
''' Copies client id, workstation name, client class and cinema id from configuration onto a web
''' order so sales server calls identify the caller.
''' </summary>
Public Class OrderUtilities

    Private ReadOnly _clientConfigService As IClientApplicationConfigurationService

    Public Sub New(ByVal clientConfigService As IClientApplicationConfigurationService)
        _clientConfigService = clientConfigService
    End Sub

    ''' <summary>
    ''' Overwrites any values already on the order, so calling it repeatedly is harmless.
    ''' </summary>
    Public Sub SetupOrderForVss(order As Vista.Connect.WebClient.Order, ByVal cinemaId As String)

        order.ClientID = _clientConfigService.ClientId
        order.WorkstationName = _clientConfigService.WorkstationName
        order.ClientClass = _clientConfigService.ClientClass
        order.CinemaID = cinemaId

    End Sub
End Class

''' <summary>
''' Each early return in AddVoucherTicketFromBarcode fills one of these: an empty barcode, a failed
''' voucher validation, a missing or wrong PIN, or a failed ticket validation. A booking failure is
''' reported through VoucherValidationResult.
''' </summary>
Public Class AddVoucherTicketToOrderValidationResult

    Public Property AddTicketsToOrderValidationResult() As ValidationResult(Of AddTicketsToOrderValidationResult)
    Public Property VoucherValidationResult() As ValidationResult(Of VoucherBarcodeValidationResult)
    Public Property VoucherTicketRequriesPIN() As Boolean
    Public Property IncorrectVoucherPIN() As Boolean
    Public Property VoucherBarcodeIsEmpty() As Boolean
End Class
''' <summary>
''' Carries the added voucher ticket on success and the validation error otherwise.
''' </summary>
Public Class AddVoucherTicketToOrderResponse
    Inherits ValidationResult(Of AddVoucherTicketToOrderValidationResult)
    Public Property VoucherTicketAddedToOrder() As Vista.Connect.Ticket
End Class

''' <summary>
''' OrderTickets sets only one of these per failure: the add-tickets validation error or the cinema
''' booking error.
''' </summary>
Public Class OrderTicketsResult
    Public Property AddTicketsToOrderResult() As AddTicketsToOrderValidationResult
    Public Property OrderTicketsAtCinemaResult() As OrderTicketsAtCinemaResult
End Class

''' <summary>
''' Raised by AddTicketsToSession when a ticket cannot be added for lack of loyalty points.
''' </summary>
Public Class InsufficientLoyaltyPointsException
    Inherits Exception
End Class
