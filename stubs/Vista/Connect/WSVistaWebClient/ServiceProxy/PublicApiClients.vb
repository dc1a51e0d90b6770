' Stand-in for the maker's Vista.Connect.WSVistaWebClient.ServiceProxy.PublicApiClients library (not available here): only the types and members this site uses.
Imports Vista.Connect.Services

Namespace Connect.WSVistaWebClient.ServiceProxy.PublicApiClients

    Public Class RestLoyaltyService
        Implements IRestLoyaltyService
    End Class

End Namespace
