' Stand-in for the maker's Vista.Connect.Loyalty.Services library (not available here): only the types and members this site uses.
Imports Vista.Connect.Loyalty
Imports Vista.Connect.Services

Namespace Connect.Loyalty.Services

    Public Class LoyaltyAccountService
        Implements ILoyaltyAccountService
    End Class

    Public Class LoyaltyClubDataService
        Implements ILoyaltyClubDataService

        Public Function GetAllClubs() As IEnumerable(Of Club) Implements ILoyaltyClubDataService.GetAllClubs
            Return StandIn.CinemaServer.Current.LoyaltyClubs
        End Function
    End Class

    Public Class LoyaltyEmailService
        Implements ILoyaltyEmailService
    End Class

    Public Class LoyaltyMemberActivationService
        Implements ILoyaltyMemberActivationService
    End Class

    Public Class LoyaltyMemberRecognitionService
        Implements ILoyaltyMemberRecognitionService
    End Class

    ''' <summary>The loyalty server's members.</summary>
    Public Class LoyaltyMemberService
        Implements ILoyaltyMemberService

        ''' <summary>The member with that e-mail address, username or card number and password; Nothing when the details do not match.</summary>
        Public Function ValidateMember(login As String, password As String) As Vista.Loyalty.Interpreter.LoyaltyMember Implements ILoyaltyMemberService.ValidateMember
            Dim server = StandIn.CinemaServer.Current
            Return server.ToLoyaltyMember(server.ValidateMember(login, password))
        End Function

        Public Function GetMember(memberId As String) As Vista.Loyalty.Interpreter.LoyaltyMember Implements ILoyaltyMemberService.GetMember
            Dim server = StandIn.CinemaServer.Current
            Return server.ToLoyaltyMember(server.FindMember(memberId))
        End Function
    End Class

    Public Class LoyaltyPreferenceService
        Implements ILoyaltyPreferenceService

        ''' <summary>The cinemas of the loyalty programme (the stand-in's cinemas but its online gift store) but those hidden.</summary>
        Public Function GetPreferredSiteList(cinemasToHide As IEnumerable(Of String)) As IEnumerable(Of LoyaltyCinema) Implements ILoyaltyPreferenceService.GetPreferredSiteList
            Return StandIn.CinemaServer.Current.Cinemas.Where(Function(c) Not c.IsGiftStore AndAlso Not cinemasToHide.Contains(c.Id)).
                Select(Function(c) New LoyaltyCinema With {.ID = c.Id, .Name = c.Name, .NameAlt = c.NameAlt}).ToList()
        End Function
    End Class

    ''' <summary>The loyalty server's rewards: the catalogue, and buying a reward with points, which sends the member the reward e-mail.</summary>
    Public Class LoyaltyRewardService
        Implements ILoyaltyRewardService

        Public Function GetManualRewardsForMember(request As Requests.LoyaltyRewards.GetManualRewardsForMemberRequest) As Responses.LoyaltyRewards.GetManualRewardsForMemberResponse Implements ILoyaltyRewardService.GetManualRewardsForMember
            Dim server = StandIn.CinemaServer.Current
            Return New Responses.LoyaltyRewards.GetManualRewardsForMemberResponse With {.RecognitionTypes = server.RecognitionTypes, .ItemClasses = server.ItemClasses,
                .ItemGroups = server.ItemGroups, .Rewards = server.Rewards}
        End Function

        Public Function GetManualReward(request As Requests.LoyaltyRewards.GetManualRewardRequest) As Responses.LoyaltyRewards.GetManualRewardResponse Implements ILoyaltyRewardService.GetManualReward
            Return New Responses.LoyaltyRewards.GetManualRewardResponse With {.Reward = StandIn.CinemaServer.Current.FindReward(request.RecognitionId)}
        End Function

        Public Function PurchaseManualReward(request As Requests.LoyaltyRewards.PurchaseManualRewardRequest) As Responses.LoyaltyRewards.PurchaseManualRewardResponse Implements ILoyaltyRewardService.PurchaseManualReward
            Dim server = StandIn.CinemaServer.Current
            Dim outcome = server.BuyReward(request.MembershipId, request.RecognitionId, request.Quantity)
            Dim response As New Responses.LoyaltyRewards.PurchaseManualRewardResponse With {.PurchaseSuccessful = outcome = StandIn.CinemaServer.RewardPurchase.Bought,
                .InsufficientPoints = outcome = StandIn.CinemaServer.RewardPurchase.InsufficientPoints, .RecognitionNoLongerAvailable = outcome = StandIn.CinemaServer.RewardPurchase.NoLongerAvailable,
                .RecognitionNotFound = outcome = StandIn.CinemaServer.RewardPurchase.NotFound, .UpdatedMember = server.ToLoyaltyMember(server.FindMember(request.MembershipId))}
            If response.PurchaseSuccessful Then
                response.UpdatedReward = server.FindReward(request.RecognitionId)
                SendRewardEmail(response.UpdatedMember, response.UpdatedReward, request)
            End If
            Return response
        End Function

        ''' <summary>The reward e-mail (texts of section LoyaltyRewardEmail): the reward, its points, where to collect it and the collection notes.</summary>
        Private Shared Sub SendRewardEmail(member As Vista.Loyalty.Interpreter.LoyaltyMember, reward As ManualReward, request As Requests.LoyaltyRewards.PurchaseManualRewardRequest)
            Dim alt = request.EmailData.IsAltLang
            Dim cinema = StandIn.CinemaServer.Current.Cinemas.FirstOrDefault(Function(c) request.LoyaltyCinemaId.HasValue AndAlso CInt(c.Id) = request.LoyaltyCinemaId.Value)
            Dim phrase = Function(key As String) Vista.Web.Language.LanguageManager.GetText("LoyaltyRewardEmail", key)
            Dim lines = {String.Format(phrase("Body"), member.FirstName, If(alt, reward.NameAlt, reward.Name), reward.Recognition.PointsCost * request.Quantity),
                If(cinema Is Nothing, Nothing, String.Format(phrase("Pickup"), If(alt, cinema.NameAlt, cinema.Name))),
                If(alt, reward.Recognition.CollectionInstructionsAlt, reward.Recognition.CollectionInstructions), request.EmailData.AdditionalCollectionInstructions}
            Email.Mailer.Send(member.Email, String.Format(phrase("Subject"), If(alt, reward.NameAlt, reward.Name)),
                              String.Join(vbCrLf & vbCrLf, lines.Where(Function(l) Not String.IsNullOrEmpty(l))), isHtml:=False)
        End Sub
    End Class

    Public Class MembershipProgramService
        Implements IMembershipProgramService
    End Class

    Public Class OrderLoyaltyService
        Implements IOrderLoyaltyService

        ''' <summary>Reads the order's member, with their points balance, from the loyalty server again.</summary>
        Public Sub RefreshLoyaltyMemberData(order As Order) Implements IOrderLoyaltyService.RefreshLoyaltyMemberData
            If order.LoyaltyMember Is Nothing Then Return
            Dim server = StandIn.CinemaServer.Current
            order.LoyaltyMember = server.ToLoyaltyMember(server.FindMember(order.LoyaltyMember.MemberId))
        End Sub
    End Class

End Namespace
