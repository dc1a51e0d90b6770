Imports System.Text.RegularExpressions

Public Class PayWithPointsTests
    Private Const Page As String = "visPayWithPoints.aspx"

    ''' <summary>A member signed in with two adult tickets (150 points each) for session 1003 and two small popcorns (50 points each), sent on to pay with points.</summary>
    Private Shared Function MemberWithOrder(username As String, password As String) As HttpClient
        ' Signs in on the session's ticket page, orders two adult tickets, then two of concession
        ' C001. The redirect is checked here so that a change in the flow fails inside this helper
        ' rather than in a later assertion.
        Const Tickets As String = "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1003"
        Dim visitor = NewClient()
        PostBack(visitor, Tickets, visitor.GetStringAsync(Tickets).Result, "SignInWidget$signInButton", "username=" & username, "password=" & password)
        OrderTickets(visitor, Tickets, "ticket-0001;rid-;seq-0=2")
        Dim chosen = PostBack(visitor, "visSelectConcessions.aspx", visitor.GetStringAsync("visSelectConcessions.aspx").Result, "btnConcessionsNext", "item-C001=2")
        Assert.Equal("/visPayWithPoints.aspx?visLang=1", chosen.Headers.Location.OriginalString)
        Return visitor
    End Function

    ''' <summary>Posts Next with the page's items, those whose id starts with one of the prefixes paid with points (for a concession, its first row only).</summary>
    Private Shared Function PayWith(visitor As HttpClient, ParamArray itemIds As String()) As HttpResponseMessage
        ' Reads the order items JSON from the page script and rewrites each brace-delimited
        ' object, so it needs objects without nested braces. Remove returns True only while that
        ' id is still in the list, and it takes the id out, so each id flags a single row. Two
        ' tickets T-1 and T-2 are both flagged, but of two C-C001 rows only the first gets
        ' redeemedQty 1.
        Dim html = visitor.GetStringAsync(Page).Result
        Dim chosen As New List(Of String)(itemIds)
        Dim items = Regex.Replace(Regex.Match(html, "var m_orderItemsJsonString = '(.*?)';").Groups(1).Value, "\{[^}]*\}",
            Function(item) If(chosen.Remove(Regex.Match(item.Value, """itemId"":""([^""]*)""").Groups(1).Value), item.Value.Replace("""redeemedQty"":0", """redeemedQty"":1"), item.Value))
        ' The .x and .y fields stand for a click on the Next image button, so no event target is
        ' posted.
        Return PostBack(visitor, Page, html, "", "ibtnNext.x=1", "ibtnNext.y=1", "txtRedeemedItemList=" & items)
    End Function

    Private Shared Function PointsAvailable(visitor As HttpClient) As Decimal
        ' Reads the balance from the page script, and CDec throws if it is missing.
        Return CDec(Regex.Match(visitor.GetStringAsync(Page).Result, "var m_PointsAvailable = ([\d.]+);").Groups(1).Value)
    End Function

    <Fact>
    Public Sub AMemberPaysForItemsWithPointsAndTheirBalanceFalls()
        Dim visitor = MemberWithOrder("ann@club.example", "popcorn")
        Dim list = GetPage(visitor, Page)
        ' The Adult row shows its price and a cost of 150 points in adjacent cells.
        Assert.Matches("Adult</span></td>\s*<td><span[^>]*>kr 135.00</span></td>\s*<td class=""points-required""><span[^>]*>150</span>", list)
        Assert.Contains(">Popcorn, small<", list)
        Dim balance = PointsAvailable(visitor)

        ' Ticket rows have ids starting with "T-", and all of them are paid with points.
        Dim ticketIds = Regex.Matches(list, """itemId"":""(T-\d+)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
        Assert.Equal("/visPayment.aspx?visLang=1", PayWith(visitor, ticketIds).Headers.Location.OriginalString)
        ' Once both tickets are paid with points, the payment page total is 110.00.
        Assert.Contains("Total <span>kr 110.00", GetPage(visitor, "visPayment.aspx?visLang=1"))

        Confirm(visitor, "name=Ann", "email=ann@example.org", "terms-conditions-agree=on", "payment-method=vista-card-capture")
        Pay(visitor, "4111111111111111")
        FinishTests.FollowToConfirmation(visitor, visitor.GetStringAsync("visWebPaymentFinish.aspx?visWebPay=Y").Result)
        ' A new order is started so that the pay-with-points page can be read again after the
        ' booking is finished.
        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1003", "ticket-0001;rid-;seq-0=1")
        ' The balance falls by 300 points, two tickets at 150 each.
        Assert.Equal(balance - 300, PointsAvailable(visitor))
    End Sub

    <Fact>
    Public Sub EachRedeemedRowPaysOneItemAndTheBalanceMustCoverThem()
        Dim visitor = MemberWithOrder("ann@club.example", "popcorn")
        ' Passing the concession id once redeems one of the two popcorn rows.
        Assert.Equal("/visPayment.aspx?visLang=1", PayWith(visitor, "C-C001").Headers.Location.OriginalString)
        Assert.Matches("var m_OrderTotalInCents = 31500;", visitor.GetStringAsync(Page).Result)
        Assert.Contains("Total <span>kr 335.00", GetPage(visitor, "visPayment.aspx?visLang=1"))

        ' This member's balance must not cover even one ticket. The post goes to the error page
        ' and the page then shows no points used.
        Dim poorer = MemberWithOrder("bo@club.example", "ferry22")
        Assert.StartsWith("/visError.aspx", PayWith(poorer, Regex.Match(poorer.GetStringAsync(Page).Result, """itemId"":""(T-\d+)""").Groups(1).Value).Headers.Location.OriginalString)
        Assert.Matches("var m_intPointsUsed = 0;", poorer.GetStringAsync(Page).Result)
    End Sub

    <Fact>
    Public Sub ChangingTheSessionTakesItOutOfTheOrder()
        Dim visitor = MemberWithOrder("ann@club.example", "popcorn")
        ' A ticket for session 1002 is added, then Change Session is pressed on the
        ' pay-with-points page.
        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1002", "ticket-0001;rid-;seq-0=1")
        Dim changed = PostBack(visitor, Page, visitor.GetStringAsync(Page).Result, "", "ibtnChangeSession.x=1", "ibtnChangeSession.y=1")
        Assert.Equal("/?visLang=1", changed.Headers.Location.OriginalString)
        Dim cart = GetPage(visitor, "OrderCart.aspx")
        ' The cart keeps the two adult tickets of session 1003 and loses the single ticket of
        ' session 1002.
        Assert.Contains("2 x Adult", cart)
        Assert.DoesNotContain("1 x Adult", cart)
    End Sub

End Class
