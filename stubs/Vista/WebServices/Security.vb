' Stand-in for the maker's Vista.WebServices.Security library (not available here): only the types and members this site uses.

Namespace WebServices.Security

    Public Interface IClientApiIdentityProvider
    End Interface

    Public Class ClientApiIdentityProvider
        Implements IClientApiIdentityProvider
    End Class

End Namespace
