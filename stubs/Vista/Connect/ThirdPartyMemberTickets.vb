' Stand-in for the maker's Vista.Connect.ThirdPartyMemberTickets library (not available here): only the types and members this site uses.

Namespace Connect.ThirdPartyMemberTickets

    Public Interface IThirdPartyMemberTicketService
        Function MapMemberTicketToTicketData(memberTicket As MemberTicket, ticketType As SessionTicketType, approval As MemberTicketApproval, salesChannel As String) As IEnumerable(Of WebClient.TicketData)
    End Interface

    Public Interface IThirdPartyMemberTicketsClientSettings
    End Interface

    ''' <summary>
    ''' Turns an approved member ticket into the tickets to add to the order: the approved number,
    ''' at the approved price, carrying the member's card.
    ''' </summary>
    Public Class ThirdPartyMemberTicketService
        Implements IThirdPartyMemberTicketService

        Public Function MapMemberTicketToTicketData(memberTicket As MemberTicket, ticketType As SessionTicketType, approval As MemberTicketApproval, salesChannel As String) As IEnumerable(Of WebClient.TicketData) Implements IThirdPartyMemberTicketService.MapMemberTicketToTicketData
            Return {New WebClient.TicketData With {.TicketType = ticketType.TicketTypeCode, .Qty = approval.ApprovedQty,
                .TicketDescription = ticketType.Description, .TicketDescriptionAlt = ticketType.DescriptionAlt, .TicketPriceCents = approval.ApprovedPriceInCents \ approval.ApprovedQty,
                .TotalTicketFeeInCents = ticketType.GetTotalTicketFeeAmountInCents(salesChannel), .AreaCategorySequenceNumber = ticketType.AreaCategorySequence,
                .IsSeatAllocationOn = ticketType.IsAllocatableSeating, .MMCProviderName = memberTicket.MemberProviderName, .MemberTicketCardNumber = memberTicket.MemberCardNumber}}
        End Function
    End Class

    Public Class ValidateThirdPartyMemberTicketRequest
        Public Property Cinema As Cinema
        Public Property Session As Session
        Public Property Tickets As List(Of MemberTicket)
        Public Property LoyaltyMemberContext As Loyalty.ILoyaltyMemberContext
        Public Property CustomerLanguageTag As String
        Public Property AllowPartialApprovals As Boolean
    End Class

    ''' <summary>Member tickets of one type that a card holder asks for.</summary>
    Public Class MemberTicket
        Public Property TicketTypeCode As String
        Public Property MemberProviderName As String
        Public Property MemberCardNumber As String
        Public Property IsLoyalty As Boolean
        Public Property TicketPriceInCents As Integer
        Public Property TicketPriceOverrideInCents As Integer
        Public Property TicketQuantity As Integer
    End Class

    ''' <summary>How many tickets of a type the provider approves, and what they cost together.</summary>
    Public Class MemberTicketApproval
        Public Property TicketTypeCode As String
        Public Property ApprovedQty As Integer
        Public Property ApprovedPriceInCents As Integer
    End Class

    Public Class ValidateThirdPartyMemberTicketResponse
        Public Property IsApproved As Boolean
        Public Property IsPartialApproval As Boolean
        Public Property MemberProviderMessage As String
        Public Property MemberTicketApprovals As New List(Of MemberTicketApproval)
    End Class

End Namespace
