Imports System.Text.RegularExpressions

Public Class WebPaymentConfirmTests

    ''' <summary>The confirm page as the external gateway sends the visitor to it, having authorised the payment.</summary>
    Private Shared Function ConfirmUrl(visitor As HttpClient) As String
        ' Passes the visitor's session id from its cookie as visUserID, so each visitor gets a URL
        ' of its own.
        Return "visWebPaymentConfirm.aspx?visPayerID=PAYER1&visAuthID=AUTH1&visCardType=EXTERNAL&visUserID=" & UserSessionId(visitor)
    End Function

    ''' <summary>A visitor with one adult ticket (kr 95.00) for session 2001, which has no seat plan.</summary>
    Private Shared Function VisitorWithTicket() As HttpClient
        Dim visitor = NewClient()
        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0002&txtSessionId=2001", "ticket-0101;rid-;seq-0=1")
        Return visitor
    End Function

    Private Shared Function PayNow(visitor As HttpClient, ParamArray fields As String()) As HttpResponseMessage
        ' Fetches the confirm page afresh and posts it back as a Pay now click with the given form
        ' fields.
        Return PostBack(visitor, ConfirmUrl(visitor), visitor.GetStringAsync(ConfirmUrl(visitor)).Result, "btnPayNowClick", fields)
    End Function

    ''' <summary>The page's text without its markup.</summary>
    Private Shared Function PageText(html As String) As String
        ' Tags become spaces before entity decoding, and runs of whitespace then shrink to one
        ' space, so assertions can match the visible text as one line.
        Return Regex.Replace(Net.WebUtility.HtmlDecode(Regex.Replace(html, "<[^>]+>", " ")), "\s+", " ")
    End Function

    <Fact>
    Public Sub PayNowBooksTheOrderThroughTheBankServicesPage()
        Dim visitor = VisitorWithTicket()
        Dim page = PageText(visitor.GetStringAsync(ConfirmUrl(visitor)).Result)
        ' One adult seat at kr 90.00 plus the kr 5.00 booking fee makes the kr 95.00 total.
        Assert.Contains("1 Adult Seats: kr 90.00 Subtotal kr 90.00 Booking fee kr 5.00 Total kr 95.00", page)
        Assert.Contains("Name E-mail I accept the terms and conditions", page)

        Dim paid = PayNow(visitor, "txtCardName=Ann", "txtEmail=ann@example.org", "chkTerms=on")
        Assert.Equal("/visWebPaymentFinish.aspx?visLang=1&visWebPay=Y", paid.Headers.Location.OriginalString)
        Dim confirmation = FinishTests.FollowToConfirmation(visitor, visitor.GetStringAsync(paid.Headers.Location.OriginalString).Result)
        Assert.Matches("Booking number: <strong>\d+</strong>", confirmation)
        Assert.Contains("Total kr 95.00", confirmation)
    End Sub

    <Fact>
    Public Sub PayNowNeedsTheRequiredDetailsAValidEmailAndTheTerms()
        Dim visitor = VisitorWithTicket()
        ' Each call posts one field set on the same visitor and returns the page text with the
        ' validation message.
        Dim message = Function(fields As String()) PageText(PayNow(visitor, fields).Content.ReadAsStringAsync().Result)
        Assert.Contains("Please enter your name.", message({"txtEmail=ann@example.org", "chkTerms=on"}))
        Assert.Contains("Please enter your e-mail address.", message({"txtCardName=Ann", "chkTerms=on"}))
        Assert.Contains("Please enter a valid e-mail address.", message({"txtCardName=Ann", "txtEmail=ann@example", "chkTerms=on"}))
        Assert.Contains("Please accept the terms and conditions.", message({"txtCardName=Ann", "txtEmail=ann@example.org"}))
    End Sub

    <Fact>
    Public Sub AnOrderChangedCancelledOrAlreadyPaidGoesBackToTheCart()
        Dim changed = VisitorWithTicket()
        Dim html = changed.GetStringAsync(ConfirmUrl(changed)).Result
        ' Waits over a second before changing the order, so the change comes at a later time than
        ' the page that is posted back below.
        Threading.Thread.Sleep(1100)
        OrderTickets(changed, "visSelectTickets.aspx?cinemacode=0002&txtSessionId=2001", "ticket-0101;rid-;seq-0=2")
        ' Posts the html fetched before the change, not a fresh page, so the site receives a
        ' confirm page older than the order.
        Assert.Equal("/OrderCart.aspx?visLang=1&cartMessage=5", PostBack(changed, ConfirmUrl(changed), html, "btnPayNowClick").Headers.Location.OriginalString)

        Dim cancelled = VisitorWithTicket()
        html = cancelled.GetStringAsync(ConfirmUrl(cancelled)).Result
        ' The order is cancelled from the cart while the confirm html is kept, so the order is
        ' gone when Pay now is posted.
        PostBack(cancelled, "OrderCart.aspx", cancelled.GetStringAsync("OrderCart.aspx").Result, "ibtnCancelOrder")
        Assert.Equal("/OrderCart.aspx?visLang=1&cartMessage=10", PostBack(cancelled, ConfirmUrl(cancelled), html, "btnPayNowClick").Headers.Location.OriginalString)

        Dim paid = VisitorWithTicket()
        PayNow(paid, "txtCardName=Ann", "txtEmail=ann@example.org", "chkTerms=on")
        ' Once paid, a plain visit to the confirm page goes back to the cart.
        Assert.Equal("/OrderCart.aspx?visLang=1&cartMessage=2", paid.GetAsync("visWebPaymentConfirm.aspx").Result.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub CancelEmptiesTheOrder()
        Dim visitor = VisitorWithTicket()
        ' Cancel sends the visitor to the home page, and the cart is then empty.
        Assert.Equal("/?visLang=1", PostBack(visitor, ConfirmUrl(visitor), visitor.GetStringAsync(ConfirmUrl(visitor)).Result, "btnCancelClick").Headers.Location.OriginalString)
        Assert.Contains("Your order is empty.", GetPage(visitor, "OrderCart.aspx"))
    End Sub

    <Fact>
    Public Sub TheSummaryTotalsEachShowAndTheOrderAndItsButtonsChangeIt()
        Dim visitor = NewClient()
        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1003", "ticket-0001;rid-;seq-0=2")
        PostBack(visitor, "visSelectConcessions.aspx", visitor.GetStringAsync("visSelectConcessions.aspx").Result, "btnConcessionsNext", "item-C001=2")
        Dim html = visitor.GetStringAsync(ConfirmUrl(visitor)).Result
        Dim page = PageText(html)
        ' Two adults at kr 270.00 and two popcorn at kr 90.00 make the kr 360.00 subtotal, and the
        ' kr 20.00 booking fee brings it to kr 380.00. The two \S+ tokens match the seat text.
        Assert.Matches("2 Adult Seats: \S+ \S+ kr 270\.00 2 Popcorn, small kr 90\.00 Subtotal kr 360\.00", page)
        Assert.Contains("Booking fee kr 20.00 Total kr 380.00", page)

        ' Finds the full posted name of a button in the summary's first showtime row by its
        ' prefix, since the part after the name is not fixed here.
        Dim button = Function(name As String) Regex.Match(html, "name=""(visOrderSummary\$rptShowtimeList\$ctl00\$" & name & "[^""]*)""").Groups(1).Value
        Assert.Equal("/visSelectTickets.aspx?cinemacode=0001&txtSessionId=1003&visLang=1", PostBack(visitor, ConfirmUrl(visitor), html, button("ibtnModifyTickets")).Headers.Location.OriginalString)
        ' The page is fetched again after returning from the ticket page, so the delete post
        ' carries the page as it now is.
        html = visitor.GetStringAsync(ConfirmUrl(visitor)).Result
        ' Deleting the only showtime empties the order.
        Assert.Equal("/OrderCart.aspx?visLang=1&cartMessage=8", PostBack(visitor, ConfirmUrl(visitor), html, button("ibtnDelete")).Headers.Location.OriginalString)
        Assert.Contains("Your order is empty.", GetPage(visitor, "OrderCart.aspx"))
    End Sub

End Class
