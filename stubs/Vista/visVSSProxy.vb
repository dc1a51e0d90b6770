' Stand-in for the maker's visVSSProxy library (not available here), the sales-server client: only the
' types and members this site uses.

Namespace Global.visVSSProxy

    Public Interface IVSSClient
        Function TransNew() As TransNewResponse
        Function ReserveSeats(tempTransactionId As String, sessionId As String, seatData As String, releaseExistingReservations As String) As ReserveSeatsVSSResponse
    End Interface

    Public Class TransNewResponse
        Public Property TempTransactionId As String
    End Class

    Public Class ReserveSeatsVSSResponse
        Public Property ReturnCode As Integer
    End Class

    ''' <summary>
    ''' The session has no seats left to sell.
    ''' </summary>
    Public Class SessionSoldOutException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
