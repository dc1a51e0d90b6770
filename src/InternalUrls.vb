''' <summary>
''' Builds the relative error page URL: visError.aspx, with an AltMessage query parameter holding
''' the enum member name for any message other than None, then visLang set to 1 for the primary
''' language or 2 otherwise. The visLang parameter is joined with "?" or "&amp;" depending on
''' whether a query already exists. For example, ClosedSite for the non-primary language gives
''' visError.aspx?AltMessage=ClosedSite&amp;visLang=2.
''' </summary>
Friend Class InternalUrls

    Public Shared Function GetErrorPageUrl(ByVal isPrimaryLang As Boolean, Optional ByVal message As ErrorMessage = ErrorMessage.None) As String

        Dim fullPage As String = "visError.aspx"

        If message <> ErrorMessage.None Then
            fullPage += "?AltMessage=" + [Enum].GetName(GetType(ErrorMessage), message)
        End If

        Return AppendLanguageCodeToUrl(fullPage, isPrimaryLang)

    End Function

    Private Shared Function AppendLanguageCodeToUrl(ByVal url As String, ByVal isPrimaryLang As Boolean) As String

        Dim prefix As String
        If url.Contains("?") Then
            prefix = "&"
        Else
            prefix = "?"
        End If

        Dim lang As String
        If (isPrimaryLang) Then lang = "1" Else lang = "2"

        Return $"{url}{prefix}visLang={lang}"

    End Function

    Public Enum ErrorMessage
        None
        SessionNotExist
        ClosedCinema
        ClosedSite
        NoTickets
    End Enum

End Class
