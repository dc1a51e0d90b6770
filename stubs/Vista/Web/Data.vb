' Stand-in for the maker's Vista.Web.Data library (not available here): only the types and members this site uses.

Namespace Web.Data

    Public Interface IPropertyLoader(Of T)
    End Interface

    Public Class EmptyPropertyLoader(Of T)
        Implements IPropertyLoader(Of T)
    End Class

End Namespace
