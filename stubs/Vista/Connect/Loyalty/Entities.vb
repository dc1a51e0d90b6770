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

    ''' <summary>A cinema of the loyalty programme, where rewards may be collected.</summary>
    Public Class LoyaltyCinema
        Public Property ID As String
        Public Property Name As String
        Public Property NameAlt As String
    End Class

    ''' <summary>A reward a member may buy with points, with its names.</summary>
    Public Class ManualReward
        Public Property Recognition As Vista.Loyalty.Interpreter.DataTypes.Recognition
        Public Property Name As String
        Public Property NameAlt As String
        Public Property Description As String
        Public Property DescriptionAlt As String
    End Class

    ''' <summary>
    ''' Who the visitor is to the loyalty server: signed in as a member, or not.
    ''' </summary>
    Public Interface ILoyaltyMemberContext
        ReadOnly Property IsAuthenticated As Boolean
        ReadOnly Property UserSessionId As String
    End Interface

End Namespace
