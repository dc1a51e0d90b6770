Imports System.Text.RegularExpressions

Public Class ShopTests
    Private Const Shop As String = "visShop.aspx"

    ''' <summary>
    ''' Loads the shop and posts it back as a checkout click, so each call starts from the page's
    ''' current hidden fields and adds the given item quantities.
    ''' </summary>
    Private Shared Function Order(visitor As HttpClient, ParamArray fields As String()) As HttpResponseMessage
        Return PostBack(visitor, Shop, visitor.GetStringAsync(Shop).Result, "ctl00$ContentBody$btnShopCheckout", fields)
    End Function

    <Fact>
    Public Sub AGiftStoreOrderWithAGiftIsPaidAndConfirmedByEmail()
        ' A fresh address per run lets the mail lookup below pick out this test's message among
        ' all those the shared site has written.
        Dim email = Guid.NewGuid().ToString("N") & "@example.org"
        Dim visitor = NewClient()
        Assert.Contains("Gift card 200 kr", GetPage(visitor, Shop))
        Dim ordered = Order(visitor, "item-G001=1", "item-M001=2",
                            "gift-recipients=[{""name"":""Eva"",""email"":""eva@example.org"",""senderName"":""Ann"",""message"":""Happy birthday"",""gifts"":{""G002"":1}}]")
        Assert.Equal("/Confirm.aspx", ordered.Headers.Location.OriginalString)
        Dim confirm = GetPage(visitor, "Confirm.aspx")
        Assert.Contains("1 x Cinema night for two", confirm)
        Assert.Contains("A gift for Eva <eva@example.org>", confirm)
        Assert.Contains("Delivery <span>kr 9.00</span>", confirm)
        ' The kr 787.00 total is kr 9.00 delivery, kr 258.00 for the two mugs and kr 320.00 for
        ' the gift, which leaves kr 200.00 for item G001.
        Assert.Contains("Total <span>kr 787.00</span>", confirm)

        Site.Confirm(visitor, "name=Ann", "email=" & email, "terms-conditions-agree=on", "delivery-name=Ann", "delivery-address1=Storgatan 1",
                     "delivery-town=Umeå", "delivery-postcode=90325", "delivery-country=Sweden", "billing-same-as-delivery=on")
        ' Payment answers with a redirect to the finish page, which is then fetched and followed
        ' to the confirmation.
        Assert.Equal("/visWebPaymentFinish.aspx?visWebPay=Y", Pay(visitor, "4111111111111111").Headers.Location.OriginalString)
        Dim confirmation = FinishTests.FollowToConfirmation(visitor, visitor.GetStringAsync("visWebPaymentFinish.aspx?visWebPay=Y").Result)
        Dim bookingNumber = Regex.Match(confirmation, "Booking number: <strong>(\d+)</strong>").Groups(1).Value
        Assert.NotEqual("", bookingNumber)
        Assert.Contains("2 x norraNix mug kr 258.00", confirmation)
        Assert.Contains("We post your items to you.", confirmation)

        ' Single fails the test if no mail, or more than one, is addressed to this run's address.
        Dim mail = IO.Directory.GetFiles(IO.Path.Combine(SiteFolder, "App_Data", "Mail")).Select(AddressOf IO.File.ReadAllText).Single(Function(m) m.Contains("To: " & email))
        ' The body starts after the first blank line, which ends the mail's headers. It is Base64
        ' text of UTF-8 HTML and is decoded before the checks.
        Dim body = Net.WebUtility.HtmlDecode(Text.Encoding.UTF8.GetString(Convert.FromBase64String(mail.Substring(mail.IndexOf(vbCrLf & vbCrLf)).Trim())))
        Assert.Contains("Your order number is <strong>" & bookingNumber & "</strong>", body)
        Assert.Contains("<td>1 x Cinema night for two</td><td>kr 320.00</td>", body)
        Assert.Contains("Storgatan 1<br />90325 Umeå<br />Sweden", body)
    End Sub

    <Fact>
    Public Sub AMembersMembershipPurchaseGoesOnToTheLoyaltyPages()
        ' Signs a member in on a ticket page, buys one item, confirms and pays, then returns where
        ' the finish page redirects. Each member's case runs on its own client.
        Dim finish = Function(login As String, password As String, item As String) As String
                         Dim visitor = NewClient()
                         Dim tickets = "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1002"
                         PostBack(visitor, tickets, visitor.GetStringAsync(tickets).Result, "SignInWidget$signInButton", "username=" & login, "password=" & password)
                         Order(visitor, item)
                         Site.Confirm(visitor, "name=Member", "email=member@example.org", "terms-conditions-agree=on")
                         Pay(visitor, "4111111111111111")
                         Return visitor.GetAsync("visWebPaymentFinish.aspx?visWebPay=Y").Result.Headers.Location.OriginalString
                     End Function
        ' The loyalty pages are the browsing site's home page here; an account not yet activated goes to its activation page.
        Assert.Equal("/", finish("dee@club.example", "join2027", "item-G010=1"))
        Assert.Equal("/?purchased=Y&membership=Y", finish("ann@club.example", "popcorn", "item-G010=1"))
        ' Item G011 gives only the purchased flag, while G010 for an active member also adds the
        ' membership flag.
        Assert.Equal("/?purchased=Y", finish("bo@club.example", "ferry22", "item-G011=1"))
    End Sub

    <Fact>
    Public Sub TheShopRefusesTooManyTooDearOrUnknownItems()
        Dim visitor = NewClient()
        ' The gift dialog asks for the recipient's name and e-mail address before it adds a gift.
        Dim page = GetPage(visitor, Shop)
        Assert.Contains("data-field=""Name"" type=""text"" maxlength=""100"" required", page)
        Assert.Contains("data-field=""Email"" type=""email"" maxlength=""254"" required", page)
        Assert.Contains("You can buy at most 10 of an item.", Order(visitor, "item-G001=11").Content.ReadAsStringAsync().Result)
        ' The gift in the order above shows that G002 costs kr 320.00, so four come to kr
        ' 1,280.00, over the kr 1,000.00 limit.
        Assert.Contains("Your items can cost at most kr 1,000.00 in all.", Order(visitor, "item-G002=4").Content.ReadAsStringAsync().Result)
        Assert.Contains("An item you chose is no longer sold.", Order(visitor, "item-X999=1").Content.ReadAsStringAsync().Result)
        ' None of the refused checkouts put anything in the cart.
        Assert.Contains("Your order is empty.", GetPage(visitor, "OrderCart.aspx"))
    End Sub

    <Fact>
    Public Sub TheMasterPageShowsTheMenuAndTheChosenSiteGroupsCinemas()
        Dim request As New HttpRequestMessage(HttpMethod.Get, Shop & "?visLang=2")
        ' The SiteGroup cookie picks which group's cinemas the master page lists.
        request.Headers.Add("Cookie", "SiteGroup=Bygden")
        Dim page = Net.WebUtility.HtmlDecode(NewClient().SendAsync(request).Result.Content.ReadAsStringAsync().Result)
        ' With visLang=2 the menu is in the second language, and the shop item is marked as
        ' selected.
        Assert.Contains("<li><a href=""/?visLang=2"">Filmer</a></li><li class=""selected""><a href=""visShop.aspx?visLang=2"">Presentbutik</a></li>", page)
        Assert.Contains("<h2>Bygden</h2><ul><li>norraNix Centrum</li><li>norraNix Bygdegården</li></ul>", page)
        ' A plain request with no cookie or language shows no footer element.
        Assert.DoesNotContain("<footer", GetPage(NewClient(), Shop))
    End Sub
End Class
