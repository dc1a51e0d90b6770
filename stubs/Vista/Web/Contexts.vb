' Stand-in for the maker's Vista.Web.Contexts library (not available here): only the types and members this site uses.

Namespace Web.Contexts

    Public Interface IHttpContextBaseProvider
    End Interface

    Public Class HttpContextBaseProvider
        Implements IHttpContextBaseProvider
    End Class

End Namespace
