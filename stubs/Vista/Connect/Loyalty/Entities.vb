' Stand-in for the maker's Vista.Connect.Loyalty library (not available here): only the types and members this site uses.

Namespace Connect.Loyalty

    Public Class BaseData
    End Class

    Public Class Club
    End Class

    Public Class LoyaltySettings
    End Class

    Public Class MemberModuleCardVerifier
    End Class

    Public Class MembershipProgram
    End Class

    Public Class LoyaltyCinema
    End Class

End Namespace
