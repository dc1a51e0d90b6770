' Stand-in for the maker's Vista.Connect.WebClient.Interfaces library (not available here): only the types and members this site uses.

Namespace Connect.WebClient.Interfaces

    Public Interface IWebClientLoyaltyCommunicationSettings
    End Interface

End Namespace
