' Stand-in for the maker's Vista.Connect.WebClient.Services.CardWallet library (not available here): only the types and members this site uses.
Imports Vista.Connect.Services

Namespace Connect.WebClient.Services.CardWallet

    Public Class CardWalletClient
    End Class

    Public Class CardWalletService
        Implements ICardWalletService
    End Class

End Namespace
