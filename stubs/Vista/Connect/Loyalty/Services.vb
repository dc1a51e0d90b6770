' Stand-in for the maker's Vista.Connect.Loyalty.Services library (not available here): only the types and members this site uses.
Imports Vista.Connect.Loyalty
Imports Vista.Connect.Services

Namespace Connect.Loyalty.Services

    Public Class LoyaltyAccountService
        Implements ILoyaltyAccountService
    End Class

    Public Class LoyaltyClubDataService
        Implements ILoyaltyClubDataService

        Public Function GetAllClubs() As IEnumerable(Of Club) Implements ILoyaltyClubDataService.GetAllClubs
            Return StandIn.CinemaServer.Current.LoyaltyClubs
        End Function
    End Class

    Public Class LoyaltyEmailService
        Implements ILoyaltyEmailService
    End Class

    Public Class LoyaltyMemberActivationService
        Implements ILoyaltyMemberActivationService
    End Class

    Public Class LoyaltyMemberRecognitionService
        Implements ILoyaltyMemberRecognitionService
    End Class

    ''' <summary>The loyalty server's members.</summary>
    Public Class LoyaltyMemberService
        Implements ILoyaltyMemberService

        ''' <summary>The member with that e-mail address, username or card number and password; Nothing when the details do not match.</summary>
        Public Function ValidateMember(login As String, password As String) As Vista.Loyalty.Interpreter.LoyaltyMember Implements ILoyaltyMemberService.ValidateMember
            Dim server = StandIn.CinemaServer.Current
            Return server.ToLoyaltyMember(server.ValidateMember(login, password))
        End Function

        Public Function GetMember(memberId As String) As Vista.Loyalty.Interpreter.LoyaltyMember Implements ILoyaltyMemberService.GetMember
            Dim server = StandIn.CinemaServer.Current
            Return server.ToLoyaltyMember(server.FindMember(memberId))
        End Function
    End Class

    Public Class LoyaltyPreferenceService
        Implements ILoyaltyPreferenceService
    End Class

    Public Class LoyaltyRewardService
        Implements ILoyaltyRewardService
    End Class

    Public Class MembershipProgramService
        Implements IMembershipProgramService
    End Class

    Public Class OrderLoyaltyService
        Implements IOrderLoyaltyService

        ''' <summary>Reads the order's member, with their points balance, from the loyalty server again.</summary>
        Public Sub RefreshLoyaltyMemberData(order As Order) Implements IOrderLoyaltyService.RefreshLoyaltyMemberData
            If order.LoyaltyMember Is Nothing Then Return
            Dim server = StandIn.CinemaServer.Current
            order.LoyaltyMember = server.ToLoyaltyMember(server.FindMember(order.LoyaltyMember.MemberId))
        End Sub
    End Class

End Namespace
