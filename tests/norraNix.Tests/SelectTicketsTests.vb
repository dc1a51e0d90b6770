''' <summary>
''' Drives a running site's ticket page over HTTP. Each test loads the page and posts it back as an
''' order with ticket quantities, then checks either the redirect the site sends or the text the
''' page shows. The clients do not follow redirects, so a successful order is read from the Location
''' header, while a refused one comes back as the page itself with a message. Order state lives in
''' the visitor's cookies, so a test reuses one client when a later request must see an earlier
''' order, and takes a new one when each case must start empty.
''' </summary>
Public Class SelectTicketsTests
    Private Const Session1002 As String = "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1002"

    <Fact>
    Public Sub ChosenTicketsAreBookedAndReplacedWhenChosenAgain()
        Dim client = NewClient()
        ' Two adults and one child total kr 395.00 with a kr 30.00 booking fee, so the three
        ' tickets come to kr 365.00.
        Dim response = OrderTickets(client, Session1002, "ticket-0001;rid-;seq-0=2", "ticket-0002;rid-;seq-0=1")
        Assert.Equal("/visSelectSeats.aspx?visLang=1", response.Headers.Location.OriginalString)
        Dim page = GetPage(client, Session1002)
        Assert.Contains("2 x Adult", page)
        Assert.Contains("1 x Child", page)
        Assert.Contains("Booking fee <span>kr 30.00", page)
        Assert.Contains("Total <span>kr 395.00", page)
        ' Without the cinema code in the URL, the page still shows the order for the session.
        Assert.Contains("2 x Adult", GetPage(client, "visSelectTickets.aspx?txtSessionId=1002"))

        ' Ordering again on the same session replaces the earlier tickets instead of adding to
        ' them, so the adults go and only the senior is counted.
        OrderTickets(client, Session1002, "ticket-0003;rid-;seq-0=1")
        page = GetPage(client, Session1002)
        Assert.DoesNotContain("x Adult", page)
        Assert.Contains("1 x Senior", page)
        Assert.Contains("Total <span>kr 120.00", page)
    End Sub

    <Fact>
    Public Sub FreeSeatingWithoutConcessionsGoesOnToConfirm()
        Dim response = OrderTickets(NewClient(), "visSelectTickets.aspx?cinemacode=0002&txtSessionId=2001", "ticket-0101;rid-;seq-0=2")
        Assert.Equal("/Confirm.aspx", response.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub RejectedTicketsKeepThePageWithTheReason()
        Dim tooMany = OrderTickets(NewClient(), Session1002, "ticket-0001;rid-;seq-0=11").Content.ReadAsStringAsync().Result
        Assert.Contains("You can order at most 10 tickets in one order.", tooMany)
        Dim twoAreas = OrderTickets(NewClient(), Session1002, "ticket-0001;rid-;seq-0=1", "ticket-0005;rid-;seq-0=1").Content.ReadAsStringAsync().Result
        Assert.Contains("All tickets for a session must be in the same seating area.", twoAreas)
        Dim soldOut = OrderTickets(NewClient(), "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1005", "ticket-0001;rid-;seq-0=1").Content.ReadAsStringAsync().Result
        Assert.Contains("There are not enough tickets left for this session.", soldOut)
        ' With no quantities posted, the page comes back with its ticket fields still in it and
        ' the empty-order message.
        Dim noTickets = OrderTickets(NewClient(), Session1002).Content.ReadAsStringAsync().Result
        Assert.Contains("name=""ticket-0001;rid-;seq-0""", noTickets)
        Assert.Contains("Your order is empty.", noTickets)
    End Sub

    <Fact>
    Public Sub SessionsThatCannotBeSoldGoToTheErrorPage()
        Dim client = NewClient()
        Assert.Equal("/visError.aspx?AltMessage=SessionNotExist&visLang=1", client.GetAsync("visSelectTickets.aspx?cinemacode=0001&txtSessionId=9999").Result.Headers.Location.OriginalString)
        ' Session 1002 exists under cinema 0001, so the session is looked up within the cinema
        ' given.
        Assert.Equal("/visError.aspx?AltMessage=SessionNotExist&visLang=1", client.GetAsync("visSelectTickets.aspx?cinemacode=0002&txtSessionId=1002").Result.Headers.Location.OriginalString)
        Assert.Equal("/visError.aspx?AltMessage=NoTickets&visLang=1", client.GetAsync("visSelectTickets.aspx?cinemacode=0001&txtSessionId=1007").Result.Headers.Location.OriginalString)
        Assert.Equal("/visError.aspx?AltMessage=NoTickets&visLang=1", client.GetAsync("visSelectTickets.aspx?cinemacode=0001&txtSessionId=1006").Result.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub VouchersAreAddedAndRemovedThroughThePage()
        Const Session1003 As String = "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1003"
        Const AddUrl As String = "visSelectTickets.aspx?op=AddVoucherTicket&cinemacode=0001&txtSessionId=1003"
        Dim client = NewClient()
        ' Loads the page first so that the voucher posts carry the cookies it sets.
        client.GetStringAsync(Session1003).Wait()

        Dim added = PostJson(client, AddUrl, "{""voucherBarcode"":""gift0002""}")
        Assert.Contains("""isValid"":true", added)
        Assert.Contains("""description"":""Gift voucher""", added)
        Assert.Contains("""updatedOrderValues"":{", added)
        ' The same barcode in capitals counts as the voucher already added.
        Assert.Contains("This voucher is already in your order.", PostJson(client, AddUrl, "{""voucherBarcode"":""GIFT0002""}"))
        Assert.Contains("This voucher is not valid.", PostJson(client, AddUrl, "{""voucherBarcode"":""NOSUCHCODE""}"))
        Assert.Contains("""voucherRequiresPIN"":true", PostJson(client, AddUrl, "{""voucherBarcode"":""GIFT0003""}"))
        Assert.Contains("The PIN for this voucher is not correct.", PostJson(client, AddUrl, "{""voucherBarcode"":""GIFT0003"",""voucherPIN"":""0000""}"))
        ' Only the first voucher was accepted, so the order holds one.
        Assert.Contains("1 x Gift voucher", GetPage(client, Session1003))

        PostJson(client, "visSelectTickets.aspx?op=RemoveVoucherTicket&cinemacode=0001&txtSessionId=1003", "{""voucherBarcode"":""GIFT0002""}")
        Assert.DoesNotContain("Gift voucher</span>", GetPage(client, Session1003))
    End Sub

End Class
