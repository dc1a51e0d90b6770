' Stand-in for the maker's Vista.Connect.Loyalty library (not available here): only the types and members this site uses.

Namespace Connect.Loyalty

    Public Class BaseData
    End Class

    Public Class Club
        Public Property ID As String
        Public Property Name As String
        Public Property NameAlt As String
    End Class

    Public Class LoyaltySettings
    End Class

    Public Class MemberModuleCardVerifier
    End Class

    Public Class MembershipProgram
    End Class

    Public Class LoyaltyCinema
    End Class

    ''' <summary>
    ''' Who the visitor is to the loyalty server: signed in as a member, or not.
    ''' </summary>
    Public Interface ILoyaltyMemberContext
        ReadOnly Property IsAuthenticated As Boolean
        ReadOnly Property UserSessionId As String
    End Interface

End Namespace
