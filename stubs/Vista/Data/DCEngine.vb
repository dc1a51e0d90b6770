' Stand-in for the maker's Vista.Data library (not available here): only the types and members this site uses.

Namespace Data

    ''' <summary>
    ''' The request's unit of work against the order database. The stand-in server keeps its state in
    ''' memory, so there is no connection to close; Dispose marks the engine as finished.
    ''' </summary>
    Public Class DCEngine
        Implements IDisposable

        Public Property AppId As String
        Public Property ConnectionString As String
        Public ReadOnly Property IsDisposed As Boolean

        Public Sub Dispose() Implements IDisposable.Dispose
            _IsDisposed = True
        End Sub
    End Class

End Namespace
