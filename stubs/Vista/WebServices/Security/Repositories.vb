' Stand-in for the maker's Vista.WebServices.Security.Repositories library (not available here): only the types and members this site uses.

Namespace WebServices.Security.Repositories

    Public Interface IClientApiPermissionRepository
    End Interface

    Public Interface IClientApiProfileRepository
    End Interface

    Public Interface IClientApiTokenRepository
    End Interface

    Public Class CachingClientApiTokenRepository
        Implements IClientApiTokenRepository
    End Class

End Namespace
