' Stand-in for the maker's Vista.Payments.Web library (not available here): only the types and members this site uses.
' The external payment gateway's return: the stand-in gateway knows a token when it is the reference of a payment it
' took for the order.
Imports Vista.Connect
Imports Vista.Connect.Configuration
Imports Vista.Connect.Configuration.Cinema
Imports Vista.Connect.Email
Imports Vista.Connect.Repositories
Imports Vista.Connect.Services

Namespace Payments.Web

    Public Class WebVPMServiceClient
        ''' <summary>The gateway's own server-to-server notice carries failsafe=Y; the browser's return does not.</summary>
        Public Shared Function IsRequestFailsafeNotification(request As HttpRequest) As Boolean
            Return request.QueryString("failsafe") = "Y"
        End Function
    End Class

    Public Delegate Function GiftStoreConfirmationEmailSender(emailSettings As Object, fields As Object, language As String) As EmailResult

    Public Class CompleteTransFromExternalPaymentResult
        Public Property PaymentSucceeded As Boolean
        Public Property CinemaId As String
        Public Property VistaBookingNumber As Integer
        Public Property LoyaltyPointsBalances As String
        Public Property HasLoyaltyTimedOut As Boolean
        Public Property ConfirmationSMSSucceeded As Boolean
        Public Property ConfirmationEmailSent As Boolean
        Public Property BankDisplayDataXml As String
    End Class

    ''' <summary>
    ''' Completes an order paid at the external gateway: the token must be the reference of a payment
    ''' the gateway took for the user session's order, which then covers it; the order is committed
    ''' and its confirmation e-mail sent (a gift-store order's through the site's callback).
    ''' </summary>
    Public Class PaymentFinishService
        Private ReadOnly _configurationService As IConfigurationService
        Private ReadOnly _orderRepository As IOrderRepository
        Private ReadOnly _logger As Vista.Web.ILogger
        Private ReadOnly _formattingService As IFormattingService

        Public Sub New(cinemaService As ICinemaService, internetTicketingConfigurationService As Object, configurationService As IConfigurationService,
                       orderRepository As IOrderRepository, orderWebPaymentDataRepository As IOrderWebPaymentDataRepository, webPaymentConfigRepository As IWebPaymentConfigRepository,
                       formattingService As IFormattingService, orderEmailService As IOrderEmailService, logger As Vista.Web.ILogger, printAtHomeSettings As IPrintAtHomeSettings,
                       clientApplicationIdentifiers As IClientApplicationIdentifiers, cinemaPaymentSettings As ICinemaPaymentSettings)
            _configurationService = configurationService
            _orderRepository = orderRepository
            _logger = logger
            _formattingService = formattingService
        End Sub

        Public Property LoyaltyPurchaseSignInMethod As String
        Public Property IsPrimaryLang As Boolean
        Public Property SendSMSTicketFunc As Func(Of SMSTicketParams, Boolean)
        Public Property GetPaymentFinishOrderDetailsFunc As Func(Of WebClient.Order, Boolean, PaymentFinishOrderDetails)
        ''' <summary>Sends a gift-store order's confirmation: (e-mail settings, confirmation fields, language).</summary>
        Public Property SendGiftStoreConfirmationEmailFunc As GiftStoreConfirmationEmailSender
        Public Property OnlineShopConfirmationEmailSubject As String

        Public Function CompleteTransactionFromExternalPayment(userSessionId As String, token As String, isFailsafe As Boolean, order As Order, legacyOrder As WebClient.Order,
                                                               cinema As Cinema, loyaltyPointsDecimals As String) As CompleteTransFromExternalPaymentResult
            Dim result As New CompleteTransFromExternalPaymentResult With {.CinemaId = order.CinemaId}
            Dim record = StandIn.CinemaServer.Current.GetOrder(userSessionId)
            If record Is Nothing OrElse Not record.Payments.Any(Function(p) p.Reference = token) Then Return result
            Dim historyId As String = Nothing, message As String = Nothing
            If legacyOrder.ActionVistaPaymentCompletionPhase(New WebClient.Services.Requests.ActionVistaPaymentCompletionPhaseRequest With {.BookingName = record.CustomerName},
                                                             True, True, True, historyId, message) <> 0 Then
                _logger.LogMessage("The paid order could not be committed: " & message)
                Return result
            End If
            result.PaymentSucceeded = True
            result.VistaBookingNumber = legacyOrder.VistaBookingNumber
            If _configurationService.SendBookingConfirmationEmails AndAlso order.IsOnlineShopOrder Then
                result.ConfirmationEmailSent = GiftStoreConfirmation.Send(SendGiftStoreConfirmationEmailFunc, StandIn.CinemaServer.Current.GetOrderHistory(order.CinemaId, result.VistaBookingNumber),
                                                                          OnlineShopConfirmationEmailSubject, IsPrimaryLang) = EmailResult.SUCCESS
            ElseIf _configurationService.SendBookingConfirmationEmails Then
                Dim committed = _orderRepository.GetOrderHistory(order.CinemaId, result.VistaBookingNumber)
                result.ConfirmationEmailSent = New ConfirmationEmail(committed, _formattingService, IsPrimaryLang).SendConfirmationEmail(Nothing, Nothing, False, False, Nothing)
            End If
            Return result
        End Function
    End Class

End Namespace
