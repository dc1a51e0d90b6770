' Stand-in for the maker's Vista.Connect.Repositories.OData library (not available here): only the types and members this site uses.
Imports Vista.Connect.Repositories
Imports Vista.Web.Repository

Namespace Connect.Repositories.OData

    Public Class ODataLoyaltyGenrePreferenceRepository
        Implements IGetAllRepository(Of Loyalty.Preferences.Genre)
    End Class

    Public Class ODataRepository(Of T)
        Implements IReadOnlyRepository(Of T)

        ''' <summary>The OData feed of the browsing site is not used by the ticketing pages.</summary>
        Public Function GetById(id As String) As T Implements IReadOnlyRepository(Of T).GetById
            Throw New NotSupportedException("The OData feed is not served here.")
        End Function
    End Class

End Namespace
