' Stand-in for the maker's loyalty reward requests and responses (Vista.Connect.Services.Requests/Responses, not available here): only the types and members this site uses.
Imports Vista.Connect.Loyalty
Imports Vista.Loyalty.Interpreter
Imports Vista.Loyalty.Interpreter.DataTypes

Namespace Connect.Services.Requests.LoyaltyRewards

    Public Class GetManualRewardsForMemberRequest
        Public Property MembershipId As String
    End Class

    Public Class GetManualRewardRequest
        Public Property RecognitionId As Integer
        Public Property MembershipId As String
    End Class

    Public Class PurchaseManualRewardRequest
        ''' <summary>The cinema the reward is collected at, if any.</summary>
        Public Property LoyaltyCinemaId As Integer?
        Public Property MembershipId As String
        Public Property UserSessionId As String
        Public Property Quantity As Integer
        Public Property RecognitionId As Integer
        Public Property EmailData As ManualRewardPurchaseConfirmationEmailData
    End Class

    ''' <summary>What the reward e-mail says beyond the reward: its language and pickup notes.</summary>
    Public Class ManualRewardPurchaseConfirmationEmailData
        Public Property IsAltLang As Boolean
        Public Property AdditionalCollectionInstructions As String
    End Class

End Namespace

Namespace Connect.Services.Responses.LoyaltyRewards

    Public Class GetManualRewardsForMemberResponse
        Public Property RecognitionTypes As IList(Of RecognitionType)
        Public Property ItemClasses As IList(Of ItemClass)
        Public Property ItemGroups As IList(Of ItemGroup)
        Public Property Rewards As IEnumerable(Of ManualReward)
    End Class

    Public Class GetManualRewardResponse
        Public Property Reward As ManualReward
    End Class

    Public Class PurchaseManualRewardResponse
        Public Property PurchaseSuccessful As Boolean
        Public Property InsufficientPoints As Boolean
        Public Property RecognitionNoLongerAvailable As Boolean
        Public Property RecognitionNotFound As Boolean
        Public Property UpdatedMember As LoyaltyMember
        Public Property UpdatedReward As ManualReward
    End Class

End Namespace

Namespace Connect.Services.Responses

    ''' <summary>The member signed in on a user session, as the REST loyalty service gives them; Nothing without one.</summary>
    Public Class GetMemberResponse
        Public Property LoyaltyMember As LoyaltyMember
    End Class

End Namespace
