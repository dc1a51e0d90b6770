' Stand-in for the maker's Vista.Connect.Repositories.LoyaltyWebService.LoyaltyClient library (not available here): only the types and members this site uses.

Namespace Connect.Repositories.LoyaltyWebService.LoyaltyClient

    Public Interface ILoyaltyWebServiceClient
    End Interface

    Public Class LoyaltyWebServiceClient
        Implements ILoyaltyWebServiceClient
    End Class

End Namespace
