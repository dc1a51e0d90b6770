' Stand-in for the maker's Vista.Connect.CreditCard library (not available here): only the types and members this site uses.
' A payment page posts the hash of a card it took, with the user session the card was taken for.
Imports Vista.Connect.Services

Namespace Connect.CreditCard

    ''' <summary>A card's hash and what may be shown of the card, for a user session.</summary>
    Public Class CardHashDetail
        Public Property UserSessionId As String
        Public Property CardHash As String
        Public Property MaskedCardNumber As String
        Public Property CardType As String
    End Class

    Public Class CardHashDetailValidationResult
        Public Property IsValid As Boolean
        Public Property Reason As String
    End Class

    ''' <summary>Card hash details are valid when they are complete and for the visitor's own user session.</summary>
    Public Class CardHashValidator
        Private ReadOnly _userSessionService As IUserSessionService

        Public Sub New(userSessionService As IUserSessionService)
            _userSessionService = userSessionService
        End Sub

        Public Function IsValid(detail As CardHashDetail) As CardHashDetailValidationResult
            If detail Is Nothing OrElse String.IsNullOrWhiteSpace(detail.CardHash) OrElse String.IsNullOrWhiteSpace(detail.MaskedCardNumber) OrElse String.IsNullOrWhiteSpace(detail.CardType) Then
                Return New CardHashDetailValidationResult With {.Reason = "The card hash details are incomplete."}
            End If
            If detail.UserSessionId <> _userSessionService.GetUserSessionId() Then
                Return New CardHashDetailValidationResult With {.Reason = "The card hash details are for another user session."}
            End If
            Return New CardHashDetailValidationResult With {.IsValid = True}
        End Function
    End Class

End Namespace
