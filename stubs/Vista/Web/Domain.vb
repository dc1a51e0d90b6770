' Stand-in for the maker's Vista.Web.Domain library (not available here): only the types and members this site uses.

Namespace Web.Domain

    Public Interface IDomainService(Of T)
    End Interface

    Public Class DomainService(Of T)
        Implements IDomainService(Of T)
    End Class

End Namespace
