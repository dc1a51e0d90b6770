' Stand-in for the maker's Vista.Connect.Configuration.Ticketing library (not available here): only the types and members this site uses.

Namespace Connect.Configuration.Ticketing

    Public Interface ITicketOrderLimitClientSettings
    End Interface

    Public Interface ITicketValidationClientSettings
    End Interface

    Public Class TicketOrderLimitClientSettings
        Implements ITicketOrderLimitClientSettings
    End Class

    Public Class TicketValidationClientSettings
        Implements ITicketValidationClientSettings
    End Class

End Namespace
