' Stand-in for the maker's Vista.PassManagement library (not available here): only the types and members this site uses.
' Mobile passes: the pass types the system setting AlwaysEmailedPassTypes lists go with every confirmation e-mail.

Namespace PassManagement

    Public Class Service
        Private ReadOnly _engine As Data.DCEngine

        Public Sub New(engine As Data.DCEngine)
            _engine = engine
        End Sub

        Public Function GetAlwaysEmailedPassTypes() As IEnumerable(Of String)
            Return If(StandIn.CinemaServer.Current.GetSetting("AlwaysEmailedPassTypes"), "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        End Function
    End Class

End Namespace

Namespace PassManagement.Contracts

    ''' <summary>A mobile pass: its package and the file name it goes by.</summary>
    Public Class Pass
        Private ReadOnly _package As Byte()

        Public Sub New(fileName As String, fileExtention As String, package As Byte())
            Me.FileName = fileName
            Me.FileExtention = fileExtention
            _package = package
        End Sub

        Public ReadOnly Property FileName As String
        Public ReadOnly Property FileExtention As String

        Public Function GetPackage() As Byte()
            Return _package
        End Function
    End Class

End Namespace
