' Stand-in for the maker's Vista.Connect.WebClient.Services.CardWallet library (not available here): only the types and members this site uses.
Imports Vista.Connect.Services

Namespace Connect.WebClient.Services.CardWallet

    Public Class CardWalletClient
    End Class

    ''' <summary>The loyalty members' saved cards, kept by the stand-in server.</summary>
    Public Class CardWalletService
        Implements ICardWalletService

        Public Function GetCardByToken(token As String) As WalletCard Implements ICardWalletService.GetCardByToken
            Dim card = StandIn.CinemaServer.Current.WalletCards.FirstOrDefault(Function(c) c.Token = token)
            Return If(card Is Nothing, Nothing, New WalletCard With {.AccessToken = card.Token, .CardType = card.CardType, .MaskedCardNumber = card.MaskedCardNumber})
        End Function

        Public Sub RemoveCardFromWallet(card As WalletCard) Implements ICardWalletService.RemoveCardFromWallet
            Dim wallet = StandIn.CinemaServer.Current.WalletCards
            SyncLock wallet
                If wallet.RemoveAll(Function(c) c.Token = card.AccessToken) = 0 Then Throw New ArgumentException("No card in a wallet has the token " & card.AccessToken)
            End SyncLock
        End Sub
    End Class

End Namespace
