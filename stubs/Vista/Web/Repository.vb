' Stand-in for the maker's Vista.Web.Repository library (not available here): only the types and members this site uses.
Imports Vista.Connect.Repositories

Namespace Web.Repository

    Public Interface IReadOnlyRepository(Of T)
    End Interface

    Public Class WebRequestParameterRepository
        Implements IWebRequestParameterRepository
    End Class

End Namespace
