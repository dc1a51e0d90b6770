' Result of redeeming a reward: a success flag, a message, the member's point balances, a
' formatted update date and the manual recognition.
Imports System.Collections.Generic
Imports Vista.Loyalty.Interpreter.DataTypes
Imports InternetTicketing.Domain.ViewModels

Namespace AjaxResponses
    Public Class PurchaseRewardAjaxResponse

        ''' <summary>
        ''' Starts as an empty list, so callers can add balances without a null check.
        ''' </summary>
        Public PointBalances As List(Of LoyaltyPointsBalanceViewModel) = New List(Of LoyaltyPointsBalanceViewModel)()
        Public LoyaltyMemberUpdateDateFormatted As String
        Public ManualRecognition As Recognition
        Public Property RedemptionSuccessful As Boolean
        Public Property RedemptionMessage As String

    End Class
End Namespace
