' Stand-in for the maker's Vista.Connect.WSVistaWebClient.ServiceProxy library (not available here): only the types and members this site uses.

Namespace Connect.WSVistaWebClient.ServiceProxy

    Public Interface IJsonWebClient
    End Interface

    Public Class JsonWebClient
        Implements IJsonWebClient
    End Class

    Public Class RestLoyaltyClient
    End Class

    ''' <summary>
    ''' The AutoMapper maps between the Connect API's contracts and the site's types.
    ''' </summary>
    Public Class ConnectApiMapperProfile
        Inherits AutoMapper.Profile
    End Class

End Namespace
