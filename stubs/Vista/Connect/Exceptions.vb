' Stand-in for the maker's Vista.Connect.Exceptions library (not available here): only the types and members this site uses.

Namespace Connect.Exceptions

    ''' <summary>
    ''' A look-up found no row for the given key.
    ''' </summary>
    Public Class NoRowFoundException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
