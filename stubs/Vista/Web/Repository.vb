' Stand-in for the maker's Vista.Web.Repository library (not available here): only the types and members this site uses.

Namespace Web.Repository

    Public Interface IReadOnlyRepository(Of T)
        Function GetById(id As String) As T
    End Interface

    Public Interface IGetAllRepository(Of T)
    End Interface

    ''' <summary>A repository whose entities can be listed.</summary>
    Public Interface IListingRepository(Of T)
        Function GetAll() As IEnumerable(Of T)
    End Interface

    Public Module GetAllRepositoryExtensions
        ''' <summary>All the repository's entities; it must be one that lists them.</summary>
        <Runtime.CompilerServices.Extension>
        Public Function GetAll(Of T)(repository As IGetAllRepository(Of T)) As IEnumerable(Of T)
            Return DirectCast(repository, IListingRepository(Of T)).GetAll()
        End Function
    End Module

    Public Interface IWebRequestParameterRepository
    End Interface

    Public Class WebRequestParameterRepository
        Implements IWebRequestParameterRepository
    End Class

End Namespace
