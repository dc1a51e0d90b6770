' Stand-in for the maker's Vista.WebServices.Security.Services library (not available here): only the types and members this site uses.

Namespace WebServices.Security.Services

    Public Interface IApiAuthorizationService
    End Interface

    Public Interface IClientApiIdentityService
    End Interface

    Public Interface IClientApiPermissionService
    End Interface

    Public Interface IClientApiProfileService
    End Interface

    Public Class ApiAuthorizationService
        Implements IApiAuthorizationService
    End Class

    Public Class ClientApiPermissionService
        Implements IClientApiPermissionService
    End Class

    Public Class ClientApiProfileService
        Implements IClientApiProfileService
    End Class

    Public Class GenericClientApiIdentityService
        Implements IClientApiIdentityService
    End Class

End Namespace
