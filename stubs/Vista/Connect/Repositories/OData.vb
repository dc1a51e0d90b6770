' Stand-in for the maker's Vista.Connect.Repositories.OData library (not available here): only the types and members this site uses.
Imports Vista.Connect.Repositories
Imports Vista.Web.Repository

Namespace Connect.Repositories.OData

    Public Class ODataLoyaltyGenrePreferenceRepository
        Implements IGetAllRepository(Of Loyalty.Preferences.Genre)
    End Class

    Public Class ODataRepository(Of T)
        Implements IReadOnlyRepository(Of T)
    End Class

End Namespace
