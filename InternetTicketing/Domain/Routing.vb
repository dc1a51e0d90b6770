Namespace Domain.Routing

    Public Interface IBrowsingSiteUriProvider
    End Interface

    Public Class BrowsingCallbackService
    End Class

    Public Class OverridableBrowsingSiteUriProvider
        Implements IBrowsingSiteUriProvider
    End Class

End Namespace
