Namespace Domain.Emails

    Public Interface ILoyaltyActivationPurchaseEmailUrls
    End Interface

    Public Interface IOnlineStoreEmailService
    End Interface

    ''' <summary>
    ''' Both classes here implement interfaces that declare no members, so naming the interface is
    ''' all each needs.
    ''' </summary>
    Public Class LoyaltyActivationPurchaseEmailUrls
        Implements ILoyaltyActivationPurchaseEmailUrls
    End Class

    Public Class OnlineStoreEmailService
        Implements IOnlineStoreEmailService
    End Class

End Namespace
