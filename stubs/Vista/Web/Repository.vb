' Stand-in for the maker's Vista.Web.Repository library (not available here): only the types and members this site uses.

Namespace Web.Repository

    Public Interface IReadOnlyRepository(Of T)
        Function GetById(id As String) As T
    End Interface

    Public Interface IWebRequestParameterRepository
    End Interface

    Public Class WebRequestParameterRepository
        Implements IWebRequestParameterRepository
    End Class

End Namespace
