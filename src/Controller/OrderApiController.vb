' Handles AJAX POST requests that change the current user's in-progress order: cancelling a
' session, removing a concession, choosing a delivery method and recipient details, and approving,
' adding and removing third-party member tickets. The constructor reads the user session id once
' and gets the loyalty member context from it. Every action works on the order tied to that id.
' Each action changes the order through a service or repository, then reloads or refetches it. It
' then passes its own payload and that order to GetOrderUpdateAjaxResponse, which adds the order's
' current totals. Member-ticket actions check the request fields, look up cinema, session and
' ticket type, and have the card validated before any ticket reaches the order.
Imports System.Web.Mvc
Imports InternetTicketing.Domain
Imports InternetTicketing.Infrastructure.Routing
Imports InternetTicketing.Infrastructure.Security
Imports InternetTicketing.Domain.Configuration
Imports InternetTicketing.Domain.Services
Imports ThirdPartyMemberTickets = Vista.Connect.ThirdPartyMemberTickets
Imports Vista.Connect
Imports Vista.Connect.Configuration.Ticketing
Imports Vista.Connect.Formatters
Imports Vista.Connect.Repositories
Imports Vista.Connect.Services
Imports Vista.Connect.WebClient
Imports Vista.Web
Imports Vista.Connect.Customers
Imports Vista.Web.Language
Imports norraNix.AjaxResponses
Namespace Controller
''' <summary>
''' Provides functionality for manipulating the users in progress order.
''' </summary>
Public Class OrderApiController
  Inherits System.Web.Mvc.Controller

  Private ReadOnly _orderRepository As IOrderRepository
  Private ReadOnly _orderTicketRepository As IOrderTicketRepository
  Private ReadOnly _orderConcessionService As IOrderConcessionService
  Private ReadOnly _orderConfirmService As IOrderConfirmService
  Private ReadOnly _orderDeliveryRepository As IOrderDeliveryRepository
  ''' <summary>
  ''' Set once in the constructor and reused by most actions to find the in-progress order, so every
  ''' request handled by this instance targets the same user's order.
  ''' </summary>
  Private ReadOnly _userSessionId As String
  Private ReadOnly _internetTicketingOrderService As InternetTicketing.Domain.Services.OrderService
  Private ReadOnly _orderConcessionRepository As IOrderConcessionRepository
  Private ReadOnly _orderService As IOrderService
  Private ReadOnly _orderTicketDomainService As OrderTicketDomainService
  Private ReadOnly _thirdPartyMemberTicketValidationService As IThirdPartyMemberTicketValidationService
  Private ReadOnly _thirdPartyMemberTicketService As ThirdPartyMemberTickets.IThirdPartyMemberTicketService
  Private ReadOnly _orderTicketsValidationService As IOrderTicketsValidationService
  Private ReadOnly _cinemaService As ICinemaService
  Private ReadOnly _ticketDataService As ITicketDataService
  Private ReadOnly _sessionRepository As ISessionRepository
  Private ReadOnly _userSessionService As IUserSessionService
  Private ReadOnly _loyaltyMemberContext As Loyalty.ILoyaltyMemberContext
  Private ReadOnly _orderUtilities As OrderUtilities
  Private ReadOnly _userLanguageService As IUserLanguageService
  Private ReadOnly _errorMessagesDisplaySettings As IErrorMessageDisplaySettings
  Private ReadOnly _logger As Vista.Web.ILogger
  Private ReadOnly _internetTicketingConfigurationService As IInternetTicketingConfigurationService
  Private ReadOnly _formattingService As IFormattingService
  Private ReadOnly _configurationService As IConfigurationService

  Public Sub New(
                    orderService As IOrderService,
                    internetTicketingOrderService As InternetTicketing.Domain.Services.OrderService,
                    orderTicketDomainService As OrderTicketDomainService,
                    orderTicketRepository As IOrderTicketRepository,
                    orderConcessionService As IOrderConcessionService,
                    orderConcessionRepository As IOrderConcessionRepository,
                    orderDeliveryRepository As IOrderDeliveryRepository,
                    orderConfirmService As IOrderConfirmService,
                    thirdPartyMemberTicketValidationService As IThirdPartyMemberTicketValidationService,
                    orderTicketsValidationService As IOrderTicketsValidationService,
                    cinemaService As ICinemaService,
                    ticketDataService As ITicketDataService,
                    sessionRepository As ISessionRepository,
                    orderRepository As IOrderRepository,
                    userSessionService As IUserSessionService,
                    formsAuthentication As IFormsAuthentication,
                    clientApplicationConfigurationService As IClientApplicationConfigurationService,
                    userLanguageService As IUserLanguageService,
                    errorMessagesDisplaySettings As IErrorMessageDisplaySettings,
                    logger As Vista.Web.ILogger,
                    internetTicketingConfigurationService As IInternetTicketingConfigurationService,
                    formattingService As IFormattingService,
                    configurationService As IConfigurationService)

    _orderService = orderService
    _internetTicketingOrderService = internetTicketingOrderService
    _orderRepository = orderRepository
    _orderTicketDomainService = orderTicketDomainService
    _orderTicketRepository = orderTicketRepository
    _orderConcessionRepository = orderConcessionRepository
    _orderConcessionService = orderConcessionService
    _orderDeliveryRepository = orderDeliveryRepository
    _orderConfirmService = orderConfirmService
    _thirdPartyMemberTicketValidationService = thirdPartyMemberTicketValidationService
    _orderTicketsValidationService = orderTicketsValidationService
    _cinemaService = cinemaService
    _ticketDataService = ticketDataService
    _sessionRepository = sessionRepository
    _userSessionService = userSessionService
    _userLanguageService = userLanguageService
    _errorMessagesDisplaySettings = errorMessagesDisplaySettings
    _logger = logger
    _internetTicketingConfigurationService = internetTicketingConfigurationService
    _formattingService = formattingService
    _configurationService = configurationService
    ' This service is taken straight from the shared Ninject kernel rather than from a constructor
    ' parameter, so it is not replaced by whatever is passed to the constructor.
    _thirdPartyMemberTicketService = Ninject.ResolutionExtensions.Get(Of Vista.Connect.ThirdPartyMemberTickets.IThirdPartyMemberTicketService)(Vista.Web.DependencyModule.Kernel)

    ' The session id must be read before the next line, because the loyalty member context is
    ' looked up by that id.
    _userSessionId = _userSessionService.GetUserSessionId()
    _loyaltyMemberContext = formsAuthentication.GetLoyaltyMemberContext(_userSessionId)
    _orderUtilities = New OrderUtilities(clientApplicationConfigurationService)
  End Sub

  <HttpPost>
  Public Function RemoveSession(orderSessionId As Integer) As JsonResult

    ' Cancellation failures are only logged, so the client still gets a redirect URL and the
    ' order's current values even when the cancel did not succeed.
    Try
      _internetTicketingOrderService.CancelSession(_userSessionId, orderSessionId)
    Catch ex As Exception
      _logger.LogException(ex)
    End Try

    ' Tickets are loaded before Sessions is checked. The client goes to the cart when the order
    ' still has any session, and to the home page when there is no order or no session.
    Dim order = _orderRepository.GetInProgressOrder(_userSessionId)
    If order IsNot Nothing Then _orderTicketRepository.LoadTicketsForOrder(order)
    Dim redirectUrl As String = If(order IsNot Nothing AndAlso order.Sessions.Any(),
                                     TicketingUrls.GetOrderCartUrl(, True),
                                     BrowsingUrls.GetHomeUrl(True))

    Dim response = GetOrderUpdateAjaxResponse(Of String)(redirectUrl, order)
    Return Json(response)
  End Function

  <HttpPost>
  Public Function RemoveConcession(concessionId As String, deliveryCode As String, finalise As Boolean?, recognitionId As String) As JsonResult

    ' The order is fetched before the removal and then reloaded in place, so the same object
    ' carries the post-removal state into the response.
    Dim order = _orderRepository.GetInProgressOrder(_userSessionId)

    Try
      _internetTicketingOrderService.RemoveConcession(_userSessionId, concessionId, deliveryCode, recognitionId)
      _orderRepository.ReloadOrder(order)

      ' finalise is nullable; the comparison is true only for an actual True, so Nothing and False
      ' both skip re-finalising.
      If finalise = True Then
        _orderConcessionRepository.LoadConcessionsForOrder(order)
        _orderDeliveryRepository.LoadDeliveriesForOrder(order)
        _orderConcessionService.SetDefaultDeliveryMethod(order)
        ' Concessions and deliveries are loaded first so the default delivery method is chosen
        ' from the order's current contents before finalising.
        _orderConfirmService.FinaliseOrderBeforePayments(order, Nothing, False)
      End If

    Catch ex As Exception
      ' As in RemoveSession, errors are logged and swallowed; the response is still built from
      ' whatever state the order object holds.
      _logger.LogException(ex)
    End Try

    ' The payload is the order total only when finalise is True; otherwise it is Nothing and the
    ' client relies on the updated order values.
    Dim response = GetOrderUpdateAjaxResponse(Of Integer?)(If(finalise, order.TotalPrice, CType(Nothing, Integer?)), order)
    Return Json(response)

  End Function

  <HttpPost>
  Public Function SetDeliveryMethod(deliveryMethodCode As String) As JsonResult

    Dim order = _orderRepository.GetInProgressOrder(_userSessionId)
    ' Unlike RemoveConcession, nothing here is caught, so a failure in any step surfaces to the
    ' caller as an error.
    _orderConcessionService.SetDeliveryMethod(order, deliveryMethodCode)
    _orderConfirmService.FinaliseOrderBeforePayments(order, Nothing, False)
    ' Reloading after finalising means TotalPrice in the payload includes charges recalculated for
    ' the new delivery method.
    _orderRepository.ReloadOrder(order)
    Dim response = GetOrderUpdateAjaxResponse(Of Integer)(order.TotalPrice, order)
    Return Json(response)

  End Function

  <HttpPost>
  Public Function UpdateDeliveryDetails(recipient As DataContracts.Recipient) As JsonResult

    ' All three fields are required; any one null or empty throws before the order is read or
    ' changed. The gift message is optional and becomes an empty string below.
    If {recipient.Name, recipient.Email, recipient.SenderName}.Any(AddressOf String.IsNullOrEmpty) Then
      Throw New ArgumentException("Required values missing.")
    End If

    Dim order = _orderRepository.GetInProgressOrder(_userSessionId)
    _orderDeliveryRepository.LoadDeliveriesForOrder(order)
    ' Single throws when no delivery, or more than one, has the code given as the recipient Id.
    Dim delivery = order.Deliveries.Single(Function(d) d.Code = recipient.Id)

    delivery.DeliveryAddress.Name = recipient.Name
    delivery.DeliveryAddress.Email = recipient.Email
    delivery.BillingAddress.Name = recipient.SenderName
    delivery.GiftMessage = If(recipient.Message, "")

    _orderConcessionService.UpdateDeliveryDetails(order, delivery)
    _orderRepository.ReloadOrder(order)

    ' The payload is an empty string; the client only needs the refreshed order values.
    Dim response = GetOrderUpdateAjaxResponse(Of String)("", order)
    Dim jsonResult = New JsonResult()
    jsonResult.Data = response
    Return jsonResult

  End Function

  <HttpPost>
  Public Function GetMemberTicketApproval(memberTicket As MemberTicket) As JsonResult
    EnsureMemberTicketIsValid(memberTicket)
    Dim cinema = _cinemaService.GetById(memberTicket.CinemaId)
    Dim session = _sessionRepository.GetSessionForCinema(sessionId:=System.Convert.ToString(memberTicket.SessionId), cinemaId:=memberTicket.CinemaId)
    Dim ticketType = _ticketDataService.GetSingleTicketTypeForSession(memberTicket.TicketTypeCode, session, True, _internetTicketingConfigurationService.SalesChannel)
    ' The fee is worked out for the configured sales channel and is only used below when fees are
    ' shown on their own line.
    Dim ticketFeeInCents As Integer = ticketType.GetTotalTicketFeeAmountInCents(_internetTicketingConfigurationService.SalesChannel)
    Dim domainMemberTicket = MapRequestMemberTicketToDomainMemberTicket(memberTicket, ticketType)

    ' The language tag stays Nothing unless user-friendly errors are enabled and a language
    ' context exists.
    Dim customerLanguageTag As String = Nothing
    If _errorMessagesDisplaySettings.DisplayUserFriendlyErrors Then
      Dim userLanguageContext As UserLanguageContext = _userLanguageService.GetUserLanguageContext()
      If userLanguageContext IsNot Nothing Then
        customerLanguageTag = userLanguageContext.UserLanguageTag
      End If
    End If

    Dim validateRequest = New ThirdPartyMemberTickets.ValidateThirdPartyMemberTicketRequest With {
      .Cinema = cinema,
      .Session = session,
      .Tickets = New List(Of ThirdPartyMemberTickets.MemberTicket) From {
        domainMemberTicket
      },
      .LoyaltyMemberContext = _loyaltyMemberContext,
      .CustomerLanguageTag = customerLanguageTag,
      .AllowPartialApprovals = True
    }

    ' Partial approvals are allowed, so the result may approve fewer tickets than requested; it is
    ' returned as is, apart from the fee adjustment, and without order values.
    Dim membershipValidatedResponse = _thirdPartyMemberTicketValidationService.ValidateThirdPartyMemberTicket(validateRequest)

    ' In IncludedSeparateLine mode the fee is shown on its own line, so it is taken out of the
    ' approved price. Only the first approval is adjusted, and the fee is subtracted once per
    ' approved ticket. For example, an approved 1500 for 1 ticket with a 150 fee returns 1350.
    If _configurationService.TicketFeeDisplayMode = ETicketFeeDisplayMode.IncludedSeparateLine Then
      If membershipValidatedResponse.MemberTicketApprovals IsNot Nothing AndAlso membershipValidatedResponse.MemberTicketApprovals.Any() Then
        With membershipValidatedResponse.MemberTicketApprovals.FirstOrDefault()
          .ApprovedPriceInCents = .ApprovedPriceInCents - ticketFeeInCents * .ApprovedQty
        End With
      End If

    End If

    Dim jsonResult = New JsonResult()
    jsonResult.Data = membershipValidatedResponse
    Return jsonResult
  End Function

  <HttpPost>
  Public Function AddMemberTicket(memberTicket As MemberTicket) As JsonResult
    EnsureMemberTicketIsValid(memberTicket)
    Dim cinema = _cinemaService.GetById(memberTicket.CinemaId)
    Dim session = _sessionRepository.GetSessionForCinema(sessionId:=System.Convert.ToString(memberTicket.SessionId), cinemaId:=memberTicket.CinemaId)
    Dim ticketType = _ticketDataService.GetSingleTicketTypeForSession(memberTicket.TicketTypeCode, session, True, _internetTicketingConfigurationService.SalesChannel)
    Dim domainMemberTicket = MapRequestMemberTicketToDomainMemberTicket(memberTicket, ticketType)
    Dim validateRequest = New ThirdPartyMemberTickets.ValidateThirdPartyMemberTicketRequest With {
      .Cinema = cinema,
      .Session = session,
      .Tickets = New List(Of ThirdPartyMemberTickets.MemberTicket) From {
        domainMemberTicket
      },
      .LoyaltyMemberContext = _loyaltyMemberContext,
      .AllowPartialApprovals = True
    }
    ' The card is validated again with the same request shape as the approval action, minus the
    ' language tag; a result that is not approved throws before the order is touched.
    Dim membershipValidatedResponse = _thirdPartyMemberTicketValidationService.ValidateThirdPartyMemberTicket(validateRequest)

    If Not membershipValidatedResponse.IsApproved Then
      Throw New System.Exception("GetAddMemberTicketForOrderApproval must be called before AddMemberTicket")
    End If

    ' Ticket data is built from the first approval only, so the approved quantity and price of
    ' that approval decide what is added.
    Dim mappedTickets = _thirdPartyMemberTicketService.MapMemberTicketToTicketData(domainMemberTicket, ticketType, membershipValidatedResponse.MemberTicketApprovals.FirstOrDefault, _internetTicketingConfigurationService.SalesChannel)
    Dim ticketList = mappedTickets.ToList()

    ' The session id is read again here and passed to GetOrder, which throws when it is empty or
    ' the order lookup does not return "OK".
    Dim userSessionID As String = _userSessionService.GetUserSessionId()
    Dim currentOrder As Vista.Connect.WebClient.Order = GetOrder(userSessionID)
    _orderUtilities.SetupOrderForVss(currentOrder, cinema.ID)

    ' The order is prepared for the cinema first, then the mapped tickets are checked against
    ' session, order, cinema and loyalty member before anything is added.
    Dim addTicketsResult = _orderTicketsValidationService.ValidateAddTicketsToOrder(
        ticketList,
        session,
        currentOrder,
        cinema,
        _loyaltyMemberContext)

    If Not addTicketsResult.IsValid Then
      Throw New System.Exception("Member ticket failed validation and cannot be added to the order.")
    End If

    ' The session id is parsed as Int32, so a non-numeric id throws here after validation has
    ' already passed.
    _orderTicketDomainService.AddTicketsToOrder(
        ticketList,
        System.Int32.Parse(session.SessionId),
        cinema.ID,
        currentOrder,
        False)

    ' The per-ticket fee comes from the first mapped ticket; with no mapped tickets it is Nothing.
    Dim ticketFeePerTicketInCents = ticketList.FirstOrDefault?.TotalTicketFeeInCents

    If _configurationService.TicketFeeDisplayMode = ETicketFeeDisplayMode.IncludedSeparateLine Then
      If membershipValidatedResponse.MemberTicketApprovals IsNot Nothing AndAlso membershipValidatedResponse.MemberTicketApprovals.Any() Then
        With membershipValidatedResponse.MemberTicketApprovals.FirstOrDefault()
          ' Same adjustment as in GetMemberTicketApproval, but using the mapped ticket's fee; a
          ' missing fee subtracts 0. For example, 2 approved at 3000 with a 150 fee gives 2700.
          .ApprovedPriceInCents = .ApprovedPriceInCents - (If(ticketFeePerTicketInCents.HasValue, ticketFeePerTicketInCents.Value * .ApprovedQty, 0))
        End With
      End If

    End If

    Dim addMemberTicketResponse = New AddMemberTicketResponse With {
     .IsApproved = membershipValidatedResponse.IsApproved,
     .IsPartialApproval = membershipValidatedResponse.IsPartialApproval,
     .MemberProviderMessage = membershipValidatedResponse.MemberProviderMessage,
     .MemberTicketApprovals = membershipValidatedResponse.MemberTicketApprovals,
     .TotalTicketFeesPerTicketInCents = ticketFeePerTicketInCents,
     .TotalTicketFeesPerTicketInCentsForDisplay = TicketFeeDisplayHelper.GetIncludedTicketFeeDescription(ticketFeePerTicketInCents, _formattingService, _configurationService.TicketFeeDisplayMode)
    }

    ' The whole order is fetched fresh after the add so the returned totals include the new
    ' tickets.
    Dim returnedOrder = _orderService.GetEntireInProgressOrder(Nothing)
    Dim response = GetOrderUpdateAjaxResponse(Of AddMemberTicketResponse)(addMemberTicketResponse, returnedOrder)

    Dim jsonResult = New JsonResult()
    jsonResult.Data = response
    Return jsonResult
  End Function

  <HttpPost>
  Public Function RemoveMemberTicket(memberTicket As MemberTicket) As JsonResult
    Dim cinema = _cinemaService.GetById(memberTicket.CinemaId)
    Dim session = _sessionRepository.GetSessionForCinema(sessionId:=System.Convert.ToString(memberTicket.SessionId), cinemaId:=memberTicket.CinemaId)


    Dim userSessionID As String = _userSessionService.GetUserSessionId()
    Dim currentOrder As Vista.Connect.WebClient.Order = GetOrder(userSessionID)
    _orderUtilities.SetupOrderForVss(currentOrder, cinema.ID)

    ' Tickets are removed when they match the ticket type, the card (by hash or number) and the
    ' session; this action does not run EnsureMemberTicketIsValid.
    Dim ticketsToRemoveFromOrder As List(Of Vista.Connect.WebClient.Ticket) = (From t As Vista.Connect.WebClient.Ticket In currentOrder.AllTickets Where t.TicketType = memberTicket.TicketTypeCode AndAlso MatchesCardNumberOrCardHash(t, memberTicket.MemberCardNumber) AndAlso t.SessionId = Int32.Parse(session.SessionId)).ToList()

    Dim outcome As String = Nothing
    ' A return code other than 0 is treated as failure and raised with the outcome text.
    Dim resultCode As Integer = currentOrder.RemoveTickets(ticketsToRemoveFromOrder, outcome, True)
    If resultCode <> 0 Then
      Throw New System.Exception(String.Format("RemoveTickets failed with return code: {0}, and outcome: {1}.", resultCode, outcome))
    End If

    Dim returnedOrder = _orderService.GetEntireInProgressOrder(Nothing)
    Dim response = GetOrderUpdateAjaxResponse(Of RemoveMemberTicketResponse)(New RemoveMemberTicketResponse, returnedOrder)

    Dim jsonResult = New JsonResult()
    jsonResult.Data = response
    Return jsonResult
  End Function

  ''' <summary>
  ''' Request body for the member-ticket actions. SessionId and Quantity are nullable so a missing
  ''' value can be told apart from zero and rejected.
  ''' </summary>
  Public Class MemberTicket
    Public Property CinemaId As String
    Public Property SessionId As Integer?
    Public Property TicketTypeCode As String
    Public Property MemberCardNumber As String
    Public Property Quantity As Integer?
  End Class

  ''' <summary>
  ''' Payload for AddMemberTicket: the validation result plus the per-ticket fee in cents and its
  ''' formatted display text.
  ''' </summary>
  Public Class AddMemberTicketResponse
    Public Property IsApproved As Boolean
    Public Property IsPartialApproval As Boolean
    Public Property MemberProviderMessage As String
    Public Property MemberTicketApprovals As List(Of ThirdPartyMemberTickets.MemberTicketApproval)
    Public Property TotalTicketFeesPerTicketInCentsForDisplay As String
    Public Property TotalTicketFeesPerTicketInCents As Integer?
  End Class

  ''' <summary>
  ''' Empty payload; the client uses only the updated order values that wrap it.
  ''' </summary>
  Public Class RemoveMemberTicketResponse

  End Class

  ''' <summary>
  ''' When a ticket stores a card hash, the incoming value is compared with that hash, not the plain
  ''' card number, so such tickets match only if the caller sends the hash.
  ''' </summary>
  Private Function MatchesCardNumberOrCardHash(ticket As Vista.Connect.WebClient.Ticket, memberCardNumber As String) As Boolean
    If Not String.IsNullOrWhiteSpace(ticket.MemberCardHash) Then
      Return ticket.MemberCardHash = memberCardNumber
    End If

    Return ticket.MemberCard = memberCardNumber
  End Function

  Private Shared Function GetOrder(userSessionId As String) As Vista.Connect.WebClient.Order
    If System.String.IsNullOrEmpty(userSessionId) Then
      Throw New System.Exception("Customer ID cannot be resolved, therefore could not make an order for this customer as could not uniquely identify them.")
    End If

    Dim result As String = Nothing

    Dim currentOrder As Vista.Connect.WebClient.Order = visUtilities.GetOrder(userSessionId, result)

    If currentOrder Is Nothing OrElse result <> "OK" Then
      Throw New System.Exception(System.String.Format("There was a problem getting your local order. Outcome: {0}", result))
    End If

    Return currentOrder
  End Function

  ''' <summary>
  ''' Price, type code and provider name come from the session's ticket type, not the request; only
  ''' the card number and quantity come from the caller.
  ''' </summary>
  Private Shared Function MapRequestMemberTicketToDomainMemberTicket(memberTicket As MemberTicket, ticketType As SessionTicketType) As ThirdPartyMemberTickets.MemberTicket
    Dim domainMemberTicket = New ThirdPartyMemberTickets.MemberTicket
    domainMemberTicket.TicketTypeCode = ticketType.TicketTypeCode
    domainMemberTicket.MemberProviderName = ticketType.ThirdPartyMembershipName
    domainMemberTicket.MemberCardNumber = memberTicket.MemberCardNumber
    domainMemberTicket.IsLoyalty = ticketType.ThirdPartyMemberTicketType = ThirdPartyMemberTicketTypes.Loyalty
    domainMemberTicket.TicketPriceInCents = ticketType.PriceInCents
    ' A price override of -1 is always sent with the request price taken from the ticket type.
    domainMemberTicket.TicketPriceOverrideInCents = -1
    ' Quantity.Value throws if Quantity is Nothing, so EnsureMemberTicketIsValid must run first,
    ' as both callers do.
    domainMemberTicket.TicketQuantity = memberTicket.Quantity.Value
    Return domainMemberTicket
  End Function

  ''' <summary>
  ''' Checks run in a fixed order and the first failure throws, so a request missing several fields
  ''' reports only the first of cinema, ticket type, card, session and quantity.
  ''' </summary>
  Private Shared Sub EnsureMemberTicketIsValid(memberTicket As MemberTicket)
    If String.IsNullOrEmpty(memberTicket.CinemaId) Then
      Throw New ArgumentException("Cinema Id must be specified", "cinemaId")
    End If
    If String.IsNullOrEmpty(memberTicket.TicketTypeCode) Then
      Throw New ArgumentException("Ticket Type must be specified", "ticketTypeCode")
    End If
    If String.IsNullOrEmpty(memberTicket.MemberCardNumber) Then
      Throw New ArgumentException("Member Card must be specified", "memberCardNumber")
    End If
    If memberTicket.SessionId Is Nothing Then
      Throw New ArgumentNullException("sessionId")
    End If
    If memberTicket.Quantity Is Nothing Then
      Throw New ArgumentNullException("quantity")
    End If
    ' Zero and negative quantities are rejected, so mapped tickets always ask for at least one.
    If memberTicket.Quantity < 1 Then Throw New Exception($"Requested quantity ({memberTicket.Quantity}) must be greater than zero.")
  End Sub

  ''' <summary>
  ''' Returns Nothing for no order; otherwise the last-updated time serialized by the same tracker
  ''' used elsewhere for order versions.
  ''' </summary>
  Private Shared Function GetLastUpdatedTimeString(order As Vista.Connect.Order) As String
    If order Is Nothing Then Return Nothing
    Return WebFormsOrderVersionTracker.SerializeDate(order.LastUpdatedTime)
  End Function

  ''' <summary>
  ''' Wraps any payload with the order's totals and fees. With no order, updatedOrderValues is left
  ''' unset and only the payload is sent. requiresPostage is true when any gift store concession is
  ''' not delivered electronically; for example, one e-voucher and one physical item gives true,
  ''' while a null or empty list gives false.
  ''' </summary>
  Private Shared Function GetOrderUpdateAjaxResponse(Of T)(customResponse As T, order As Vista.Connect.Order) As OrderUpdateAjaxResponse(Of T)
    Dim response As New OrderUpdateAjaxResponse(Of T)
    response.response = customResponse
    If order IsNot Nothing Then
      response.updatedOrderValues = New UpdatedOrderValues With {
      .orderTotalInCents = order.TotalPrice,
      .bookingFeeInCents = order.BookingFeeInCents,
      .lastUpdatedTime = GetLastUpdatedTimeString(order),
      .deliveryFeeInCents = order.FreightValueInCents,
      .requiresPostage = If(order.GiftStoreConcessions IsNot Nothing _
                            AndAlso order.GiftStoreConcessions.Any(
                                Function(c) Not c.IsElectronicallyDelivered),
                            True,
                            False)
      }
    End If
    Return response
  End Function

End Class
End Namespace
