Imports System.Text.RegularExpressions

''' <summary>The loyalty reward kiosk and web shop, for member cy (200 points), whom no other test uses.</summary>
Public Class LoyaltyRewardTests
    Private Const Kiosk As String = "visLtyPurchaseRewardsKiosk.aspx?visMbrCardNo=7001000000000037&visMbrPass="
    Private Const Api As String = "Api/LoyaltyRewardShop/PurchaseReward/"

    ''' <summary>
    ''' Loads the ticket page first so PostBack has its form fields, then posts the credentials
    ''' through the sign-in widget. Later requests on the returned client run as the signed-in
    ''' member.
    ''' </summary>
    Private Shared Function SignedInMember() As HttpClient
        Const Tickets As String = "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1002"
        Dim member = NewClient()
        PostBack(member, Tickets, member.GetStringAsync(Tickets).Result, "SignInWidget$signInButton", "username=cy@club.example", "password=reward7")
        Return member
    End Function

    ''' <summary>The kiosk list's block of the reward with that name.</summary>
    Private Shared Function RewardBlock(html As String, name As String) As String
        ' Splitting at each reward's opening div gives one piece per reward, and the text before
        ' the first reward is a piece too. Single throws when no piece, or more than one, holds a
        ' span with exactly that name, so a missing or doubled reward fails the test at once.
        Return html.Split({"<div class=""reward"">"}, StringSplitOptions.None).Single(Function(b) b.Contains(">" & name & "</span>"))
    End Function

    ''' <summary>The text of the element with that id or class.</summary>
    Private Shared Function Value(html As String, idOrClass As String) As String
        ' Matches only where the quoted id or class value is followed directly by '>', so the
        ' attribute must be the last one in its tag. When nothing matches, the result is an empty
        ' string, and CInt on it throws.
        Return Regex.Match(html, """" & idOrClass & """>([^<]*)<").Groups(1).Value
    End Function

    ''' <summary>The web shop's rewards by name: remaining and expiry as its view model gives them (null when not shown).</summary>
    Private Shared Function ShopItems(member As HttpClient) As Dictionary(Of String, String())
        ' Needs Name, QuantityRemainingFormatted and ExpiryDateFormatted next to each other in
        ' that order. The last two are captured either as the bare word null or as a quoted string
        ' with its quotes kept. For example,
        ' "Name":"Soda","QuantityRemainingFormatted":null,"ExpiryDateFormatted":null gives Soda
        ' mapped to {"null","null"}. ToDictionary throws if a name appears twice.
        Return Regex.Matches(member.GetStringAsync("LoyaltyRewardShop.aspx").Result, """Name"":""([^""]*)"",""QuantityRemainingFormatted"":(null|""[^""]*""),""ExpiryDateFormatted"":(null|""[^""]*"")").
            Cast(Of Match)().ToDictionary(Function(m) m.Groups(1).Value, Function(m) {m.Groups(2).Value, m.Groups(3).Value})
    End Function

    <Fact>
    Public Sub KioskListsRewardsByGroupWithRedeemOnlyWhereTheBalanceCovers()
        ' Group names appear as links. A Redeem link shows only in blocks whose cost the balance
        ' covers: Soda has one, and the premiere has none.
        Dim html = GetPage(NewClient(), Kiosk & "reward7")
        Assert.Contains(">Snacks</a>", html)
        Assert.Contains(">Experiences</a>", html)
        Assert.Contains("class=""redeem""", RewardBlock(html, "Soda"))
        Assert.DoesNotContain("class=""redeem""", RewardBlock(html, "Premiere night for two"))
        ' With a wrong password the page shows the refusal and lists no rewards.
        Dim refused = GetPage(NewClient(), Kiosk & "wrong")
        Assert.Contains("The card number or password is not right.", refused)
        Assert.DoesNotContain("Soda", refused)
    End Sub

    <Fact>
    Public Sub KioskConfirmAsksForAPickupCinemaThenBuysTheReward()
        Dim terminal = NewClient()
        Dim list = GetPage(terminal, Kiosk & "reward7")
        Dim popcorn = RewardBlock(list, "Large popcorn")
        ' The reward's hidden fields, which the Redeem link's script passes on.
        Dim query = String.Join("&", Regex.Matches(popcorn, "name=""[^""]*\$(txt[A-Za-z]+?)\d*"" id=""[^""]*"" type=""hidden"" value=""([^""]*)""").Cast(Of Match)().
            Select(Function(m) m.Groups(1).Value & "=" & Uri.EscapeDataString(m.Groups(2).Value)))
        ' The pattern drops the control-name prefix up to '$' and any trailing digits, so a field
        ' named like ctl$txtCode12 becomes txtCode=value. Values are URL-escaped before they are
        ' joined with '&'.
        Dim url = "visLtyPurchaseRewardConfirmationKiosk.aspx?txtIsKioskMode=Y&" & query
        Dim mails = IO.Directory.GetFiles(IO.Path.Combine(SiteFolder, "App_Data", "Mail"))

        ' Posts the placeholder entry of the cinema list, which the page refuses with a prompt.
        ' The returned HTML then serves as the form state for the next post.
        Dim html = PostBack(terminal, url, terminal.GetStringAsync(url).Result, "ibtnConfirm", "ddlCinemas=Pickup location").Content.ReadAsStringAsync().Result
        Assert.Contains("Please choose where to collect the reward.", html)
        ' A real cinema code completes the purchase. The balance shown afterwards must be 60 lower
        ' than the one the list showed.
        html = PostBack(terminal, url, html, "ibtnConfirm", "ddlCinemas=0001").Content.ReadAsStringAsync().Result
        Assert.Contains("Your reward is redeemed.", html)
        Assert.Equal(CInt(Value(list, "lblPointsBalanceValue")) - 60, CInt(Value(html, "points-balance")))
        ' Except removes the earlier files, and Single demands exactly one new mail addressed to
        ' this member.
        Dim mail = IO.Directory.GetFiles(IO.Path.Combine(SiteFolder, "App_Data", "Mail")).Except(mails).Select(AddressOf IO.File.ReadAllText).Single(Function(m) m.Contains("To: cy@club.example"))
        Assert.Contains("Subject: Your reward: Large popcorn", mail)

        ' Back redirects to the kiosk list for the same card and password.
        Assert.EndsWith(Kiosk & "reward7", PostBack(terminal, url, html, "ibtnKioskBack").Headers.Location.OriginalString)
        ' A reloaded list shows the remaining count for the reward one lower than before the
        ' purchase.
        Assert.Equal(CInt(Value(popcorn, "remaining")) - 1, CInt(Value(RewardBlock(GetPage(terminal, Kiosk & "reward7"), "Large popcorn"), "remaining")))
    End Sub

    <Fact>
    Public Sub WebShopSendsAVisitorWhoIsNotSignedInHome()
        ' A visitor who has not signed in is redirected to the site root.
        Assert.Equal("/", NewClient().GetAsync("LoyaltyRewardShop.aspx").Result.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub ApiBuysARewardAndAnswersTheNewBalance()
        Dim member = SignedInMember()
        ' Other tests in this class also spend this member's points, so the balance is read from
        ' the page script rather than fixed.
        Dim before = CInt(Regex.Match(member.GetStringAsync("LoyaltyRewardShop.aspx").Result, "var balance = (\d+);").Groups(1).Value)
        ' The JSON reply must carry the success flag, a balance 30 lower given as plain digits,
        ' and the success message.
        Dim json = PostJson(member, Api, "{""RecognitionId"":22,""LoyaltyCinemaId"":2}")
        Assert.Contains("""RedemptionSuccessful"":true", json)
        Assert.Contains("""PointsRemainingFormatted"":""" & (before - 30) & """", json)
        Assert.Contains("Your reward is redeemed.", json)
    End Sub

    <Fact>
    Public Sub ShopListsOnlyDisplayedRewardsInStockOfTheMembersBalanceTypeByTypeAndClass()
        Dim member = SignedInMember()
        ' A Name followed by RecognitionType is a group, and one followed by ItemClass is a class.
        ' Classes get a leading space, so the expected sequence shows both the nesting and the
        ' order, for example "Snacks" then " Popcorn".
        Dim groups = Regex.Matches(member.GetStringAsync("LoyaltyRewardShop.aspx").Result, """Name"":""([^""]*)"",""(RecognitionType|ItemClass)""").Cast(Of Match)().
            Select(Function(m) If(m.Groups(2).Value = "ItemClass", " ", "") & m.Groups(1).Value)
        Assert.Equal({"Snacks", " Popcorn", " Drinks", "Experiences", " Premieres"}, groups)
        ' Only these three rewards, in this order, come through the view-model pattern for this
        ' member.
        Assert.Equal({"Large popcorn", "Soda", "Premiere night for two"}, ShopItems(member).Keys)
    End Sub

    <Fact>
    Public Sub ExpiryAndRemainingShowOnlyWithinTheirThresholds()
        Dim items = ShopItems(SignedInMember())
        ' Popcorn's remaining count is a quoted single digit and its expiry is shown. Both fields
        ' are null for the other two rewards.
        Assert.Matches("^""\d""$", items("Large popcorn")(0))
        Assert.NotEqual("null", items("Large popcorn")(1))
        Assert.Equal({"null", "null"}, items("Premiere night for two"))
        Assert.Equal({"null", "null"}, items("Soda"))
    End Sub

    <Fact>
    Public Sub PurchaseRefusesARewardBeyondTheBalanceAndAnUnknownOne()
        Dim member = SignedInMember()
        ' Reward 23 costs more than the balance, and 999 matches no reward, so each gets its own
        ' refusal text.
        Assert.Contains("You do not have enough points for this reward.", PostJson(member, Api, "{""RecognitionId"":23}"))
        Assert.Contains("This reward is no longer available.", PostJson(member, Api, "{""RecognitionId"":999}"))
    End Sub

End Class
