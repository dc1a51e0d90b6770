Imports Vista.Connect.Configuration.GiftStore

Namespace Domain.Configuration.GiftStore

    ''' <summary>The gift store's options: appSetting AllowGiftWrapping ("Y" for on).</summary>
    Public Class GiftStoreSettings
        Implements IGiftStoreSettings

        ''' <summary>
        ''' Read on every access. A missing setting, or any value other than "Y", leaves gift
        ''' wrapping off.
        ''' </summary>
        Public ReadOnly Property AllowGiftWrapping As Boolean Implements IGiftStoreSettings.AllowGiftWrapping
            Get
                Return ConfigurationManager.AppSettings("AllowGiftWrapping") = "Y"
            End Get
        End Property
    End Class

End Namespace
