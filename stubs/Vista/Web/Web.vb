' Stand-in for the maker's Vista.Web library (not available here): only the types and members this site uses.
Imports Ninject

Namespace Web

    ''' <summary>
    ''' Holds the application's one Ninject kernel, set at start-up and read by every page.
    ''' </summary>
    Public Module DependencyModule
        Public Property Kernel As IKernel
    End Module

    Public Module JsonExtensions
        ''' <summary>Reads JSON into a data contract; a JSON object is read into a dictionary by its names.</summary>
        <Runtime.CompilerServices.Extension>
        Public Function FromJson(Of T)(json As String) As T
            Dim serializer As New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(T), New Runtime.Serialization.Json.DataContractJsonSerializerSettings With {.UseSimpleDictionaryFormat = True})
            Using stream As New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(json))
                Return DirectCast(serializer.ReadObject(stream), T)
            End Using
        End Function
    End Module

    Public Interface ILogger
        Sub LogMessage(message As String)
        Sub LogMessage(message As String, ex As Exception)
        Sub LogException(ex As Exception)
        Sub LogTrace(category As String, method As String, message As String)
    End Interface

    ''' <summary>
    ''' Appends time-stamped lines to the log file. Every logger of one file shares one lock, so
    ''' lines from concurrent requests do not interleave.
    ''' </summary>
    Public Class Logger
        Implements ILogger

        Private Shared ReadOnly _fileLock As New Object
        Private ReadOnly _logFilePath As String
        Private ReadOnly _traceLog As Boolean

        Public Sub New(logFilePath As String, traceLog As Boolean)
            _logFilePath = logFilePath
            _traceLog = traceLog
        End Sub

        Public Sub LogMessage(message As String) Implements ILogger.LogMessage
            Write(message)
        End Sub

        Public Sub LogMessage(message As String, ex As Exception) Implements ILogger.LogMessage
            Write(message)
            LogException(ex)
        End Sub

        ''' <summary>
        ''' Writes the exception and its inner exceptions, the stack trace only when tracing is on,
        ''' and adds it to the error-log table.
        ''' </summary>
        Public Sub LogException(ex As Exception) Implements ILogger.LogException
            If ex IsNot Nothing Then StandIn.CinemaServer.Current.LogError(-1, ex.Message, ex.Source, "", "Exception")
            While ex IsNot Nothing
                Write(ex.GetType().FullName & ": " & ex.Message & If(_traceLog, Environment.NewLine & ex.StackTrace, ""))
                ex = ex.InnerException
            End While
        End Sub

        ''' <summary>
        ''' Written only when tracing is on.
        ''' </summary>
        Public Sub LogTrace(category As String, method As String, message As String) Implements ILogger.LogTrace
            If _traceLog Then Write(category & "." & method & ": " & message)
        End Sub

        Private Sub Write(text As String)
            SyncLock _fileLock
                Directory.CreateDirectory(Path.GetDirectoryName(_logFilePath))
                File.AppendAllText(_logFilePath, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & text & Environment.NewLine)
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' The outcome of a validation: valid when it carries no validation error.
    ''' </summary>
    Public Class ValidationResult(Of T)
        Public Property ValidationError As T

        Public ReadOnly Property IsValid As Boolean
            Get
                Return ValidationError Is Nothing
            End Get
        End Property
    End Class

End Namespace
