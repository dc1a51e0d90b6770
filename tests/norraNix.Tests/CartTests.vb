''' <summary>
''' Exercises the order cart, cancelling, time-out, order-in-progress and error-log pages and the
''' order API over HTTP, using the shared OrderTickets, PostBack, PostJson and GetPage helpers. Each
''' test starts from its own NewClient and places tickets for a fixed session. It then checks the
''' outcome on the cart page or in a redirect's Location header. Seat holds are checked through a
''' second client, whose seat map shows a seat taken while the first visitor holds it and free once
''' that order is cancelled.
''' </summary>
Public Class CartTests
    Private Const Cart As String = "OrderCart.aspx"

    ''' <summary>
    ''' With no query parts this requests plain OrderCart.aspx, while CartPage(visitor,
    ''' "cartMessage=2") requests OrderCart.aspx?cartMessage=2; several parts are joined with &amp;.
    ''' </summary>
    Private Shared Function CartPage(visitor As HttpClient, ParamArray query As String()) As String
        Return GetPage(visitor, Cart & If(query.Length = 0, "", "?" & String.Join("&", query)))
    End Function

    ''' <summary>
    ''' Fetches url afresh and posts back the page just loaded, so each click carries that page's
    ''' current form. The response is returned as is, so tests can read the redirect target from its
    ''' Location header.
    ''' </summary>
    Private Shared Function Click(visitor As HttpClient, url As String, button As String, ParamArray fields As String()) As HttpResponseMessage
        Return PostBack(visitor, url, visitor.GetStringAsync(url).Result, button, fields)
    End Function

    <Fact>
    Public Sub TheCartShowsTheOrderAndCancellingFreesItsSeats()
        Const Seats As String = "visSelectSeats.aspx?visLang=1"
        Dim visitor = NewClient()
        ' Two adult tickets for session 1004. The seat post then names both seats in txtSeatInfo
        ' as |2| followed by category|area|row|column for each seat, here row 1, columns 1 and 2.
        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1004", "ticket-0001;rid-;seq-0=2")
        PostBack(visitor, Seats, visitor.GetStringAsync(Seats).Result, "ibtnNext", "txtSeatInfo=|2|0000000001|1|1|1|0000000001|1|1|2")
        Dim page = CartPage(visitor)
        Assert.Contains("2 x Adult</span> <span class=""cart-price"">kr 270.00</span> <span class=""cart-seats"">A-1, A-2", page)
        Assert.Contains("id=""countdownTimer""", page)
        Assert.DoesNotContain("Change seats", page)
        Assert.Equal("/Confirm.aspx", Click(visitor, Cart, "ibtnCheckout").Headers.Location.OriginalString)
        Assert.Equal("/?cinemacode=0001", Click(visitor, Cart, "ibtnAddShow").Headers.Location.OriginalString)

        Dim other = NewClient()
        OrderTickets(other, "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1004", "ticket-0001;rid-;seq-0=1")
        ' While the first visitor holds seat 1|1|1, a second visitor ordering for the same session
        ' sees that seat rendered as taken.
        Assert.Contains("class=""seat taken"" data-seat=""0000000001|1|1|1""", other.GetStringAsync(Seats).Result)
        ' Cancelling takes two hops: the cart button leads to CancelUserSession.aspx, which then
        ' redirects home. Only after both hops is the cart empty and the seat shown free to the
        ' other visitor.
        Assert.Equal("/CancelUserSession.aspx", Click(visitor, Cart, "ibtnCancelOrder").Headers.Location.OriginalString)
        Assert.Equal("/", visitor.GetAsync("CancelUserSession.aspx").Result.Headers.Location.OriginalString)
        Assert.Contains("Your order is empty.", CartPage(visitor))
        Assert.Contains("class=""seat free"" data-seat=""0000000001|1|1|1""", other.GetStringAsync(Seats).Result)
    End Sub

    <Fact>
    Public Sub CartMessagesAndButtonsFollowTheOrder()
        Dim visitor = NewClient()
        Dim empty = CartPage(visitor)
        Assert.DoesNotContain("id=""ibtnCheckout""", empty)
        Assert.DoesNotContain("id=""countdownTimer""", empty)

        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0002&txtSessionId=2001", "ticket-0101;rid-;seq-0=1")
        Assert.Contains("Payment for this order has already started.", CartPage(visitor, "cartMessage=2"))
        Assert.Contains("An order can only hold sessions of one cinema.", CartPage(visitor, "cartMessage=3"))
        Assert.Contains("Your order was changed in another window.", CartPage(visitor, "cartMessage=5"))
        ' cartMessage=6 leaves the message label empty, and the checkout button still shows for
        ' this non-empty order, unlike the empty cart above.
        Dim other = CartPage(visitor, "cartMessage=6")
        Assert.Contains("<span id=""lblMessageText""></span>", other)
        Assert.Contains("id=""ibtnCheckout""", other)
    End Sub

    <Fact>
    Public Sub TheOrderApiRemovesSessionsAndConcessions()
        Dim visitor = NewClient()
        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1002", "ticket-0001;rid-;seq-0=1")
        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1003", "ticket-0002;rid-;seq-0=1")
        Const Concessions As String = "visSelectConcessions.aspx"
        PostBack(visitor, Concessions, visitor.GetStringAsync(Concessions).Result, "btnConcessionsNext", "item-C003=2")
        Assert.Contains("2 x Chocolate bar", CartPage(visitor))

        Dim removed = PostJson(visitor, "Api/Order/RemoveConcession/", "{""concessionId"":""C003"",""finalise"":true}")
        Assert.Contains("""response"":25000,", removed)
        Assert.DoesNotContain("Chocolate bar", CartPage(visitor))
        ' Removing session 1003 while 1002 remains points back to the cart. Removing the last
        ' session points to the home page and leaves the order empty.
        Assert.Contains("""response"":""OrderCart.aspx""", PostJson(visitor, "Api/Order/RemoveSession/", "{""orderSessionId"":1003}"))
        Assert.Contains("""response"":""/""", PostJson(visitor, "Api/Order/RemoveSession/", "{""orderSessionId"":1002}"))
        Assert.Contains("Your order is empty.", CartPage(visitor))
    End Sub

    <Fact>
    Public Sub DeliveriesTakeAKnownMethodAndARecipientsNameAndEmail()
        Dim visitor = NewClient()
        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0002&txtSessionId=2001", "ticket-0101;rid-;seq-0=1")
        ' A known method code is accepted with a numeric response. The failing calls use PostAsync
        ' directly, so their redirect to visError.aspx can be read from the Location header.
        Assert.Contains("""response"":9500,", PostJson(visitor, "Api/Order/SetDeliveryMethod/", "{""deliveryMethodCode"":""POST""}"))
        Dim unknownMethod = visitor.PostAsync("Api/Order/SetDeliveryMethod/", New StringContent("{""deliveryMethodCode"":""PIGEON""}", Text.Encoding.UTF8, "application/json")).Result
        Assert.Equal("/visError.aspx", unknownMethod.Headers.Location.OriginalString)
        Dim noName = visitor.PostAsync("Api/Order/UpdateDeliveryDetails/", New StringContent("{""recipient"":{""Id"":""1"",""Email"":""a@example.org"",""SenderName"":""B""}}", Text.Encoding.UTF8, "application/json")).Result
        Assert.Equal("/visError.aspx", noName.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub MemberTicketsNeedTheProvidersApproval()
        Dim visitor = NewClient()
        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1003", "ticket-0001;rid-;seq-0=1")
        ' Builds the memberTicket JSON. The quantity is spliced in unquoted, so it arrives as a
        ' JSON number.
        Dim ticket = Function(card As String, quantity As String) "{""memberTicket"":{""CinemaId"":""0001"",""SessionId"":1003,""TicketTypeCode"":""0008"",""MemberCardNumber"":""" & card & """,""Quantity"":" & quantity & "}}"
        Assert.Contains("""IsApproved"":false", PostJson(visitor, "Api/Order/GetMemberTicketApproval/", ticket("SU000000", "1")))
        ' Card SU424242 asking for 3 tickets is approved in part, for 2 at 14000 cents. Card
        ' SU000000 is refused outright, and a quantity of 0 goes to the error page.
        Dim approval = PostJson(visitor, "Api/Order/GetMemberTicketApproval/", ticket("SU424242", "3"))
        Assert.Contains("""IsPartialApproval"":true", approval)
        Assert.Contains("""ApprovedQty"":2", approval)
        Assert.Contains("""ApprovedPriceInCents"":14000", approval)
        Dim badQuantity = visitor.PostAsync("Api/Order/GetMemberTicketApproval/", New StringContent(ticket("SU424242", "0"), Text.Encoding.UTF8, "application/json")).Result
        Assert.Equal("/visError.aspx", badQuantity.Headers.Location.OriginalString)

        ' Adding the same request for 3 puts only the 2 approved tickets into the cart, at kr
        ' 150.00 for the pair. Removing with Quantity 1 is expected to leave no member-ticket line
        ' at all.
        Assert.Contains("""IsApproved"":true", PostJson(visitor, "Api/Order/AddMemberTicket/", ticket("SU424242", "3")))
        Assert.Contains("2 x Student union card</span> <span class=""cart-price"">kr 150.00", CartPage(visitor))
        PostJson(visitor, "Api/Order/RemoveMemberTicket/", ticket("SU424242", "1"))
        Assert.DoesNotContain("Student union card", CartPage(visitor))
    End Sub

    <Fact>
    Public Sub TimeUpCancelsTheOrderUnlessItChangedSince()
        Dim visitor = NewClient()
        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0002&txtSessionId=2001", "ticket-0101;rid-;seq-0=1")
        ' The passed orderLastUpdatedTime is earlier than the order just placed, so nothing is
        ' cancelled: the visitor goes to the cart with message 10 and keeps the ticket.
        Dim changed = visitor.GetAsync("visTimeOut.aspx?orderLastUpdatedTime=" & Uri.EscapeDataString("2020-01-01T00:00:00.0000000+00:00")).Result
        Assert.Equal("/OrderCart.aspx?cartMessage=10", changed.Headers.Location.OriginalString)
        Assert.Contains("1 x Adult", CartPage(visitor))

        ' Without that parameter the time-out page cancels the order outright. With mode=shop the
        ' page offers Try Again, which leads to visShop.aspx.
        Dim timedOut = GetPage(visitor, "visTimeOut.aspx")
        Assert.Contains("Your time to complete the order has run out", timedOut)
        Assert.Contains("Back to the start", timedOut)
        Assert.Contains("Your order is empty.", CartPage(visitor))
        Assert.Contains("Try Again", GetPage(visitor, "visTimeOut.aspx?mode=shop"))
        Assert.Equal("/visShop.aspx", Click(visitor, "visTimeOut.aspx?mode=shop", "btnTimeoutConfirm").Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub AnOrderInProgressIsCancelledToStartAgain()
        Dim visitor = NewClient()
        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0002&txtSessionId=2001", "ticket-0101;rid-;seq-0=1")
        Const Page As String = "visOrderInProgress.aspx?cinemacode=0002&txtSessionId=2001"
        Assert.Contains("An earlier order of yours is waiting for its payment to finish.", GetPage(visitor, Page))
        ' The continue button is posted as image coordinates ibtnContinue.x and .y, with an empty
        ' button name. It sends the visitor back to the session's ticket page and empties the
        ' earlier order.
        Dim continued = Click(visitor, Page, "", "ibtnContinue.x=1", "ibtnContinue.y=1")
        Assert.Equal("/visSelectTickets.aspx?cinemacode=0002&txtSessionId=2001", continued.Headers.Location.OriginalString)
        Assert.Contains("Your order is empty.", CartPage(visitor))
    End Sub

    <Fact>
    Public Sub TheErrorLogListsLoggedErrorsByFilter()
        Dim visitor = NewClient()
        ' A recipient with only an Id logs "Required values missing.", which the log page then
        ' lists. Narrowing the filter to Post Charge Error leaves nothing to show.
        visitor.PostAsync("Api/Order/UpdateDeliveryDetails/", New StringContent("{""recipient"":{""Id"":""1""}}", Text.Encoding.UTF8, "application/json")).Wait()
        Const Log As String = "visErrorLog.aspx"
        Assert.Contains("Required values missing.", GetPage(visitor, Log))
        Dim filtered = Click(visitor, Log, "btnGetErrors", "ddlErrorLogType=Post Charge Error", "ddlErrorLogClass=All", "ddlNumDisplay=10").Content.ReadAsStringAsync().Result
        Assert.Contains("No errors to display.", filtered)
    End Sub

End Class
