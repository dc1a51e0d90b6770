' Stand-in for the maker's Vista.Connect.ThirdPartyMemberTickets library (not available here): only the types and members this site uses.

Namespace Connect.ThirdPartyMemberTickets

    Public Interface IThirdPartyMemberTicketService
    End Interface

    Public Interface IThirdPartyMemberTicketValidationService
    End Interface

    Public Interface IThirdPartyMemberTicketsClientSettings
    End Interface

    Public Class ThirdPartyMemberTicketService
        Implements IThirdPartyMemberTicketService
    End Class

    Public Class ThirdPartyMemberTicketValidationService
        Implements IThirdPartyMemberTicketValidationService
    End Class

End Namespace
