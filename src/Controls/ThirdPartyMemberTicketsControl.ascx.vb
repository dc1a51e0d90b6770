' Works out the defaults a third-party member ticket row needs from the control's properties:
' which membership card value to pre-fill, which ticket already in the order matches a ticket
' type, and what price to show. GetTicketInOrderForTicketType looks up the ordered ticket for a
' type, and its result can be passed to GetDefaultCardNumberForTicketType as the optional
' orderedTicket. GetTicketPriceInCents reads TicketFeesExplicitAtTotalLevel to decide whether
' per-ticket fees are taken out of the shown price.
Imports Vista.Connect
Imports Vista.Connect.Services

Namespace Controls
    Public Class ThirdPartyMemberTicketsControl
        Inherits System.Web.UI.UserControl

#Region "Properties"

        Public Property IsPrimaryLanguage() As Boolean
        Public Property Formatter() As IFormattingService
        Public Property OrderedThirdPartyMemberTickets() As IEnumerable(Of GroupedTicket) = Enumerable.Empty(Of GroupedTicket)()
        Public Property ThirdPartyMemberTickets() As IEnumerable(Of SessionTicketType)
        Public Property LoggedInMemberCardNumber() As String
        Public Property UserSessionId() As String
        Public Property TicketFeesExplicitAtTotalLevel() As Boolean
        Public Property SalesChannel() As String

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' A ticket already in the order takes precedence: its card hash is used if present,
        ''' otherwise its card number, even when that is empty. With no ordered ticket, only
        ''' two-step authorised ticket types get the logged-in member's card number; every other
        ''' type gets an empty string.
        ''' </summary>
        Public Function GetDefaultCardNumberForTicketType(ticket As SessionTicketType, Optional orderedTicket As GroupedTicket = Nothing) As String
            If orderedTicket IsNot Nothing Then
                If Not String.IsNullOrEmpty(orderedTicket.ThirdPartyMemberCardHash) Then
                    Return orderedTicket.ThirdPartyMemberCardHash
                Else
                    Return orderedTicket.ThirdPartyMemberCardNumber
                End If
            End If

            If ticket.ThirdPartyMemberTicketType = ThirdPartyMemberTicketTypes.TwoStepAuthorised Then
                Return LoggedInMemberCardNumber
            Else
                Return ""
            End If
        End Function

        Public Function GetTicketInOrderForTicketType(ticketType As SessionTicketType) As GroupedTicket
            If OrderedThirdPartyMemberTickets Is Nothing Then
                Return Nothing
            End If

            ' A match needs both the ticket type code and the membership name to be equal, and the
            ' ordered ticket's membership name must not be Nothing. SingleOrDefault returns
            ' Nothing when nothing matches and throws if two ordered tickets match.
            Return OrderedThirdPartyMemberTickets.SingleOrDefault(Function(ticketInOrder) ticketInOrder.TicketTypeCode = ticketType.TicketTypeCode AndAlso
                                            ticketInOrder.ThirdPartyMembershipName.Equals(ticketType.ThirdPartyMembershipName))
        End Function

        Protected Function GetTicketPriceInCents(ticketType As GroupedTicket) As Long
            If Not TicketFeesExplicitAtTotalLevel Then
                Return ticketType.TotalPriceInCents
            Else
                ' The per-ticket fee is multiplied by the quantity before it is subtracted, and a
                ' missing fee counts as 0. For example, a total of 3000 with a fee of 150 per
                ' ticket and a quantity of 2 gives 3000 - 300 = 2700.
                Return ticketType.TotalPriceInCents - If(ticketType.TotalTicketFeeAmountInCentsPerTicket.HasValue, ticketType.TotalTicketFeeAmountInCentsPerTicket.Value, 0) * ticketType.Quantity
            End If
        End Function

#End Region

    End Class
End Namespace
