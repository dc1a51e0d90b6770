' Stand-in for the maker's Vista.Loyalty.Interpreter library (not available here): only the types and members this site uses.

Namespace Loyalty.Interpreter

    Public Class LoyaltyReferenceData
        Public Property Programs As New List(Of LoyaltyProgram)
    End Class

    ''' <summary>A kind of loyalty points and how many of them a member has.</summary>
    Public Class BalanceType
        Public Property BalanceTypeID As Integer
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
        Public Property Password As String
        ''' <summary>When the membership ends; Nothing when it does not.</summary>
        Public Property ExpiryDate As Date?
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
        ''' <summary>The member has not yet activated their account.</summary>
        Public Property RequiresActivation As Boolean

        Public ReadOnly Property FullName As String
            Get
                Return (FirstName & " " & LastName).Trim()
            End Get
        End Property
    End Class

End Namespace

Namespace Loyalty.Interpreter.DataTypes

    ''' <summary>
    ''' A reward (recognition) a member may buy with points of one balance type: what it costs, how
    ''' many are left (Unlimited for no limit), until when it is offered, and how it is collected.
    ''' </summary>
    Public Class Recognition
        Public Const Unlimited As Integer = Integer.MaxValue
        Public Property Id As Integer
        Public Property RecognitionTypeName As String
        Public Property Item As RecognitionItem
        Public Property PointsCost As Decimal
        Public Property BalanceTypeId As Integer
        Public Property TotalAvailable As Integer
        Public Property DisplayRecognition As Boolean
        Public Property LatestAvailableDate As Date?
        Public Property ImageName As String
        Public Property IsCollected As Boolean
        Public Property DaysToCollect As Integer?
        Public Property CollectionInstructions As String
        Public Property CollectionInstructionsAlt As String
        Public Property QuantityToTake As Integer
        Public Property QuantityEarned As Integer
        Public Property TotalTaken As Integer
        Public Property LimitPerMember As Integer

        Public Function IsUnlimitedReward() As Boolean
            Return TotalAvailable = Unlimited
        End Function
    End Class

    ''' <summary>The item a recognition gives, and its item class.</summary>
    Public Class RecognitionItem
        Public Property Code As String
        Public Property ItemClassCode As String
    End Class

    Public Class RecognitionType
        Public Property Name As String
        Public Property NameAlt As String
    End Class

    Public Class ItemClass
        Public Property Code As String
        Public Property Name As String
        Public Property NameAlt As String
        Public Property ItemGroupName As String
    End Class

    Public Class ItemGroup
        Public Property Name As String
    End Class

End Namespace
