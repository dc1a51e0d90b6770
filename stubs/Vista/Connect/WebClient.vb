' Stand-in for the maker's Vista.Connect.WebClient library (not available here): only the types and members
' this site uses. Its data calls are answered by the in-process stand-in server (StandIn.CinemaServer).
Imports StandIn
Imports Vista.Loyalty.Interpreter

Namespace Connect.WebClient

    Public Interface ILogger
    End Interface

    ''' <summary>
    ''' The web-client library's logger; it writes to the same file as the site's logger.
    ''' </summary>
    Public Class Logger
        Inherits Vista.Web.Logger
        Implements ILogger

        Public Sub New(logFilePath As String, traceLog As Boolean)
            MyBase.New(logFilePath, traceLog)
        End Sub
    End Class

    ''' <summary>
    ''' Data calls against the order database; each returns a DataSet with the columns the callers read.
    ''' </summary>
    Public Class DataServices
        Implements IDisposable

        Private ReadOnly _appId As String

        Public Sub New(appId As String)
            _appId = appId
        End Sub

        Public Sub New(appId As String, connectString As String)
            Me.New(appId)
        End Sub

        ''' <summary>
        ''' Writes a row to the error-log table.
        ''' </summary>
        Public Shared Sub ClientErrorMgr(errorNumber As Integer, message As String, source As String, appId As String)
            CinemaServer.Current.LogError(errorNumber, message, source, appId)
        End Sub

        Public Function GetCinemaNameBySession(sessionId As Integer, cinemaId As String, includeCinemaOperator As Boolean, ByRef outcome As String) As DataSet
            Throw New NotImplementedException("Finishing a payment and confirming the booking: visWebPaymentFinish.aspx, visPost.aspx, visConfirmation.aspx, visPaymentError.aspx")
        End Function

        Public Function GetCinemaOpName(cinemaId As String, sessionId As String, ByRef result As String) As DataSet
            Throw New NotImplementedException("Finishing a payment and confirming the booking: visWebPaymentFinish.aspx, visPost.aspx, visConfirmation.aspx, visPaymentError.aspx")
        End Function

        Public Function GetCinemaPhoneDetails(cinemaId As String, ByRef outcome As String) As DataSet
            Throw New NotImplementedException("Finishing a payment and confirming the booking: visWebPaymentFinish.aspx, visPost.aspx, visConfirmation.aspx, visPaymentError.aspx")
        End Function

        Public Function GetCinemaList(cinemaOperatorId As String, siteGroupId As String, includeClosed As Boolean, includeCinemaOperator As Boolean, language As String, cinemaId As String, ByRef outcome As String) As DataSet
            Throw New NotImplementedException("Finishing a payment and confirming the booking: visWebPaymentFinish.aspx, visPost.aspx, visConfirmation.aspx, visPaymentError.aspx")
        End Function

        Public Function GetMobileList(ByRef message As String) As DataSet
            Throw New NotImplementedException("External-card confirm flow: visWebPaymentConfirm.aspx with the visOrderSummary.ascx cart summary")
        End Function

        Public Function GetMobileList(make As String, ByRef message As String) As DataSet
            Throw New NotImplementedException("External-card confirm flow: visWebPaymentConfirm.aspx with the visOrderSummary.ascx cart summary")
        End Function

        Public Function GetPrintStream(browserSessionId As String, printDocumentType As String, ByRef message As String) As DataSet
            Throw New NotImplementedException("Print-at-home tickets: visPrintAtHome.aspx, PrintAtHomePdfGenerator and the ceTe.DynamicPDF replacement")
        End Function

        Public Shared Function InvokeNum(action As String, value As String) As String
            Throw New NotImplementedException("Finishing a payment and confirming the booking: visWebPaymentFinish.aspx, visPost.aspx, visConfirmation.aspx, visPaymentError.aspx")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' The visitor's order as the web-client library sees it, kept by the stand-in server under the
    ''' user session id.
    ''' </summary>
    Public Class Order
        Private ReadOnly _record As OrderRecord

        ''' <summary>
        ''' Loads the user session's order, starting an empty one when it has none; outcome "OK".
        ''' </summary>
        Public Sub New(sessionId As String, appId As String, ByRef outcome As String, connectString As String, debugFlag As String, keepOrderLocked As Boolean)
            _record = CinemaServer.Current.GetOrCreateOrder(sessionId)
            outcome = "OK"
        End Sub

        Public Property CinemaID As String
        Public Property ClientID As String

        Public ReadOnly Property PaymentStarted As Boolean
            Get
                Return _record.PaymentStarted
            End Get
        End Property

        ''' <summary>
        ''' Cancels the order at the server; False, with the reason in outcome, when it cannot be.
        ''' </summary>
        Public Function Cancel(ByRef outcome As String) As Boolean
            If CinemaServer.Current.CancelOrder(_record.UserSessionId) Then
                outcome = "OK"
                Return True
            End If
            outcome = "The order is complete and cannot be cancelled."
            Return False
        End Function

        Public Function MoveOrderForCancelling(ByRef outcome As String) As Boolean
            Return Cancel(outcome)
        End Function

        Public Function LoadLoyaltyMemberReferenceData(ByRef errorCode As Integer, fallbackToSite As Boolean, localMode As String, ByRef errorMessage As String, member As Object) As LoyaltyReferenceData
            Throw New NotImplementedException("Concessions: visSelectConcessions.aspx and the info pop-ups")
        End Function
    End Class

End Namespace
