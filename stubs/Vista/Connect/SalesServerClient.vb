' Stand-in for the maker's Vista.Connect.SalesServerClient library (not available here): only the types and members this site uses.

Namespace Connect.SalesServerClient

    Public Interface ISalesServerCommunicationSettings
    End Interface

    Public Interface IVSSClientFactory
    End Interface

    Public Interface IVSSProxyFactory
    End Interface

    Public Class SalesServerCommunicationSettings
        Implements ISalesServerCommunicationSettings
    End Class

    Public Class VSSClientFactory
        Implements IVSSClientFactory
    End Class

    Public Class VSSProxyFactory
        Implements IVSSProxyFactory
    End Class

End Namespace
