' Stand-in for the maker's Vista.Web.Utilities library (not available here): only the types and members this site uses.

Namespace Web.Utilities

    Public Interface IDateTimeProvider
    End Interface

    Public Class DateTimeProvider
        Implements IDateTimeProvider
    End Class

    Public Class UrlUtilities
        ''' <summary>
        ''' Appends a page to a base URL with exactly one slash between them.
        ''' </summary>
        Public Shared Function AppendPageToUrl(page As String, baseUrl As String) As String
            Return baseUrl.TrimEnd("/"c) & "/" & page.TrimStart("/"c)
        End Function
    End Class

End Namespace
