' Stand-in for the maker's Vista.Connect.TicketPriceScheme library (not available here): only the types and members this site uses.

Namespace Connect.TicketPriceScheme

    Public Interface ITicketPriceSchemeService
    End Interface

    Public Class TicketPriceSchemeService
        Implements ITicketPriceSchemeService
    End Class

End Namespace
