Imports Vista.Connect.Configuration.GiftStore

Namespace Domain.Configuration.GiftStore

    Public Class GiftStoreSettings
        Implements IGiftStoreSettings
    End Class

End Namespace
