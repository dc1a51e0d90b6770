' The in-process stand-in server (see the README): it plays the cinema's sales server, the order
' database, the loyalty server and the payment gateway that the maker's libraries talk to. One
' instance per application, created from the XML files in the folder that the appSetting
' StandInDataFolder names (relative to the site's folder). State lives in memory.
Imports System.Xml.Linq

Namespace Global.StandIn

    Public Class CinemaServer
        Private Shared ReadOnly _createLock As New Object
        Private Shared _current As CinemaServer

        Private ReadOnly _dataFolder As String

        ''' <summary>
        ''' System settings of the order database, by name.
        ''' </summary>
        Public ReadOnly Property Settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' The error-log table that DataServices.ClientErrorMgr writes to.
        ''' </summary>
        Public ReadOnly Property ErrorLog As New List(Of ErrorLogEntry)

        ''' <summary>
        ''' Web-client orders, by user session id.
        ''' </summary>
        Public ReadOnly Property Orders As New Dictionary(Of String, OrderRecord)

        Public Shared ReadOnly Property Current As CinemaServer
            Get
                SyncLock _createLock
                    If _current Is Nothing Then
                        Dim folder = If(ConfigurationManager.AppSettings("StandInDataFolder"), "")
                        _current = New CinemaServer(Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folder)))
                    End If
                    Return _current
                End SyncLock
            End Get
        End Property

        Public Sub New(dataFolder As String)
            _dataFolder = dataFolder
            For Each setting In Load("settings.xml").Elements("setting")
                Settings(setting.@name) = setting.@value
            Next
        End Sub

        Private Function Load(fileName As String) As XElement
            Return XDocument.Load(Path.Combine(_dataFolder, fileName)).Root
        End Function

        Public Function GetSetting(name As String) As String
            Dim value As String = Nothing
            Settings.TryGetValue(name, value)
            Return value
        End Function

        Public Sub LogError(errorNumber As Integer, message As String, source As String, appId As String)
            SyncLock ErrorLog
                ErrorLog.Add(New ErrorLogEntry With {.Id = ErrorLog.Count + 1, .Logged = Date.Now, .ErrorNumber = errorNumber, .Message = message, .Source = source, .AppId = appId})
            End SyncLock
        End Sub

        ''' <summary>
        ''' The user session's order, created empty when it has none.
        ''' </summary>
        Public Function GetOrCreateOrder(userSessionId As String) As OrderRecord
            SyncLock Orders
                Dim order As OrderRecord = Nothing
                If Not Orders.TryGetValue(userSessionId, order) Then
                    order = New OrderRecord With {.UserSessionId = userSessionId, .LastUpdated = Date.Now}
                    Orders(userSessionId) = order
                End If
                Return order
            End SyncLock
        End Function

        ''' <summary>
        ''' Cancels the order: it is removed with everything it held. False when it was already paid for.
        ''' </summary>
        Public Function CancelOrder(userSessionId As String) As Boolean
            SyncLock Orders
                Dim order As OrderRecord = Nothing
                If Orders.TryGetValue(userSessionId, order) AndAlso order.IsCompleted Then Return False
                Orders.Remove(userSessionId)
                Return True
            End SyncLock
        End Function
    End Class

    Public Class ErrorLogEntry
        Public Property Id As Integer
        Public Property Logged As Date
        Public Property ErrorNumber As Integer
        Public Property Message As String
        Public Property Source As String
        Public Property AppId As String
    End Class

    Public Class OrderRecord
        Public Property UserSessionId As String
        Public Property LastUpdated As Date
        Public Property PaymentStarted As Boolean
        Public Property IsCompleted As Boolean
    End Class

End Namespace
