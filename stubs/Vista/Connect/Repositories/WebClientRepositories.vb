' Stand-in for the maker's Vista.Connect.Repositories.WebClientRepositories library (not available here): only the types and members this site uses.

Namespace Connect.Repositories.WebClientRepositories

    Public Interface IWebClientSessionTicketTypeRepository
    End Interface

    Public Class WebClientSessionTicketTypeRepository
        Implements IWebClientSessionTicketTypeRepository
    End Class

End Namespace
