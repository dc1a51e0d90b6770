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
            Throw New NotImplementedException("Choosing seats: visSelectSeats.aspx, SelectSeatsDialog.aspx, and the seat-map control")
        End Function
    End Class

    Public Class VSSProxyFactory
        Implements IVSSProxyFactory
    End Class

End Namespace
