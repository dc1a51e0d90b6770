' Stand-in for the maker's Vista.Connect.Configuration.GiftStore library (not available here): only the types and members this site uses.

Namespace Connect.Configuration.GiftStore

    Public Interface IGiftStoreSettings
        ReadOnly Property AllowGiftWrapping As Boolean
    End Interface

End Namespace
