' Stand-in for the maker's Vista.Connect.SalesServerClient library (not available here): only the types and members this site uses.

Namespace Connect.SalesServerClient

    Public Interface ISalesServerCommunicationSettings
    End Interface

    Public Interface IVSSClientFactory
        Function Create(cinema As Cinema) As visVSSProxy.IVSSClient
    End Interface

    Public Interface IVSSProxyFactory
    End Interface

    Public Class SalesServerCommunicationSettings
        Implements ISalesServerCommunicationSettings
    End Class

    Public Class VSSClientFactory
        Implements IVSSClientFactory

        Public Function Create(cinema As Cinema) As visVSSProxy.IVSSClient Implements IVSSClientFactory.Create
            Return New VSSClient
        End Function
    End Class

    ''' <summary>
    ''' The cinema's sales server, reached in-process: temporary transactions that reserve seats.
    ''' </summary>
    Public Class VSSClient
        Implements visVSSProxy.IVSSClient

        Public Function TransNew() As visVSSProxy.TransNewResponse Implements visVSSProxy.IVSSClient.TransNew
            Return New visVSSProxy.TransNewResponse With {.TempTransactionId = StandIn.CinemaServer.Current.StartTransaction()}
        End Function

        ''' <summary>Release "Y" gives up the session's reserved seats; otherwise reserves the seats named.</summary>
        Public Function ReserveSeats(tempTransactionId As String, sessionId As String, seatData As String, releaseExistingReservations As String) As visVSSProxy.ReserveSeatsVSSResponse Implements visVSSProxy.IVSSClient.ReserveSeats
            Return New visVSSProxy.ReserveSeatsVSSResponse With {.ReturnCode = StandIn.CinemaServer.Current.ReserveSeats(tempTransactionId, CInt(sessionId), seatData, releaseExistingReservations = "Y")}
        End Function
    End Class

    Public Class VSSProxyFactory
        Implements IVSSProxyFactory
    End Class

End Namespace
