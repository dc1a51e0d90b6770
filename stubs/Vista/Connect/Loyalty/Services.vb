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
            Throw New NotImplementedException("Loyalty sign-in, the master page, and paying with points (visPayWithPoints.aspx)")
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

    Public Class LoyaltyMemberService
        Implements ILoyaltyMemberService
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

        Public Sub RefreshLoyaltyMemberData(order As Order) Implements IOrderLoyaltyService.RefreshLoyaltyMemberData
            Throw New NotImplementedException("Loyalty sign-in, the master page, and paying with points (visPayWithPoints.aspx)")
        End Sub
    End Class

End Namespace
