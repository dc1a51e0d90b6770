' Stand-in for the maker's Vista.Web.Caching library (not available here): only the types and members this site uses.

Namespace Web.Caching

    Public Interface IAllowNullCache(Of T)
    End Interface

    Public Interface ICache(Of T)
    End Interface

    Public Interface ICacheSettings
    End Interface

    Public Class AllowNullMemoryCache(Of T)
        Implements IAllowNullCache(Of T)
    End Class

    Public Class MemoryCache(Of T)
        Implements ICache(Of T)
    End Class

End Namespace
