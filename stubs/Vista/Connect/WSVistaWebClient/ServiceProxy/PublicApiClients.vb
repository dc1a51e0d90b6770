' Stand-in for the maker's Vista.Connect.WSVistaWebClient.ServiceProxy.PublicApiClients library (not available here): only the types and members this site uses.
Imports Vista.Connect.Services

Namespace Connect.WSVistaWebClient.ServiceProxy.PublicApiClients

    Public Class RestLoyaltyService
        Implements IRestLoyaltyService

        ''' <summary>The stand-in's loyalty server is in process, so the service URIs lead nowhere.</summary>
        Public Sub New(loyaltySvcUri As Uri, ticketingSvcUri As Uri)
        End Sub

        Public Function GetMember(userSessionId As String) As Responses.GetMemberResponse Implements IRestLoyaltyService.GetMember
            Dim server = StandIn.CinemaServer.Current
            Return New Responses.GetMemberResponse With {.LoyaltyMember = server.ToLoyaltyMember(server.GetSessionMember(userSessionId))}
        End Function
    End Class

End Namespace
