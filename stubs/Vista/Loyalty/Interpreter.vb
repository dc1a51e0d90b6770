' Stand-in for the maker's Vista.Loyalty.Interpreter library (not available here): only the types and members this site uses.

Namespace Loyalty.Interpreter

    Public Class LoyaltyReferenceData
        Public Property Programs As New List(Of LoyaltyProgram)
    End Class

    ''' <summary>A kind of loyalty points and how many of them a member has.</summary>
    Public Class BalanceType
        Public Property Name As String
        Public Property PointsRemaining As Double
    End Class

    ''' <summary>A loyalty programme; RenewItemId is the concession item that renews membership.</summary>
    Public Class LoyaltyProgram
        Public Property RenewItemId As String
    End Class

    ''' <summary>
    ''' A loyalty member as the loyalty server describes them.
    ''' </summary>
    Public Class LoyaltyMember
        Public Property MemberId As String
        Public Property CardNumber As String
        Public Property Username As String
        Public Property CurrentClubId As Integer
        Public Property ClubID As Integer
        ''' <summary>The member's card holds a gift card balance.</summary>
        Public Property GiftCard As Boolean
        Public Property GiftCardBalance As Decimal
        ''' <summary>The member's point balances (BalanceType items).</summary>
        Public Property BalanceList As New ArrayList
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property LastName As String
        Public Property Email As String
        Public Property HomePhone As String
        Public Property MobilePhone As String
        Public Property FaxNumber As String
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property Suburb As String
        Public Property City As String
        Public Property State As String
        Public Property ZipCode As String

        Public ReadOnly Property FullName As String
            Get
                Return (FirstName & " " & LastName).Trim()
            End Get
        End Property
    End Class

End Namespace
