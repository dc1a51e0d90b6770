' Stand-in for the maker's Vista.Connect.Repositories.LoyaltyWebService library (not available here): only the types and members this site uses.
Imports Vista.Connect.Loyalty
Imports Vista.Connect.Repositories
Imports Vista.Web.Repository

Namespace Connect.Repositories.LoyaltyWebService

    Public Class BaseDataRepository
        Implements IGetSingleRepository(Of BaseData)
    End Class

    Public Class ClubRepository
        Implements IGetAllRepository(Of Club)
    End Class

    Public Class LoyaltySettingsRepository
        Implements IGetSingleRepository(Of LoyaltySettings)
    End Class

    Public Class MemberModuleCardVerifierRepository
        Implements IGetAllRepository(Of MemberModuleCardVerifier)
    End Class

End Namespace
