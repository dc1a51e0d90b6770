' Stand-in for the maker's Vista.WebServices.Security.Repositories.DCEngine library (not available here): only the types and members this site uses.
Imports Vista.WebServices.Security.Repositories

Namespace WebServices.Security.Repositories.DCEngine

    Public Class ClientApiPermissionRepository
        Implements IClientApiPermissionRepository
    End Class

    Public Class ClientApiProfileRepository
        Implements IClientApiProfileRepository
    End Class

    Public Class ClientApiTokenRepository
        Implements IClientApiTokenRepository
    End Class

End Namespace
