' Stand-in for the maker's Vista.WebServices.Security.Configuration library (not available here): only the types and members this site uses.

Namespace WebServices.Security.Configuration

    Public Interface ISecuritySettings
    End Interface

    Public Class SecuritySettings
        Implements ISecuritySettings
    End Class

End Namespace
