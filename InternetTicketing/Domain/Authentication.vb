Imports Vista.Loyalty.Interpreter

Namespace Domain.Services.Requests.Authentication

    Public Class ValidateCredentialsRequest
        Public Property Username As String
        Public Property Password As String
        Public Property MemberId As String
        Public Property ClubId As Integer
    End Class

    ''' <summary>
    ''' Takes a member that has already passed validation, such as
    ''' ValidateCredentialsResponse.ValidatedMember, together with a session expiry that may be
    ''' Nothing.
    ''' </summary>
    Public Class SignInRequest
        Public Property ValidatedMember As LoyaltyMember
        Public Property SessionExpiryDate As Date?
    End Class

    Public Class SignOutRequest
        Public Property CancelAssociatedOrder As Boolean
    End Class

End Namespace

Namespace Domain.Services.Responses.Authentication

    ''' <summary>
    ''' The outcome of a credential check: a success flag, a message already localised for display,
    ''' the member, a nullable session expiry, and whether the account still needs activating.
    ''' </summary>
    Public Class ValidateCredentialsResponse
        Public Property ValidationSuccessful As Boolean
        Public Property LocalisedErrorMessage As String
        Public Property ValidatedMember As LoyaltyMember
        Public Property ValidatedMemberSessionExpiryDate As Date?
        Public Property AccountRequiresActivation As Boolean
    End Class

End Namespace
