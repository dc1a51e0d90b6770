Imports System.Text.RegularExpressions

Public Class PaymentTests
    ''' <summary>
    ''' A successful card payment redirects here.
    ''' </summary>
    Private Const Finish As String = "/visWebPaymentFinish.aspx?visWebPay=Y"

    Private Shared Function Text(response As HttpResponseMessage) As String
        ' The body is HTML-decoded so assertions can quote messages in plain text.
        Return Net.WebUtility.HtmlDecode(response.Content.ReadAsStringAsync().Result)
    End Function

    <Fact>
    Public Sub ConfirmAsksForTheRequiredFieldsThenGoesToPayment()
        Dim visitor = NewClient()
        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0002&txtSessionId=2001", "ticket-0101;rid-;seq-0=2")
        Dim page = GetPage(visitor, "Confirm.aspx")
        Assert.Contains("2 x Adult", page)
        Assert.Contains("name=""email""", page)
        ' Posting only the e-mail brings errors for the name and the terms, but not for the
        ' e-mail.
        Dim missing = Text(Confirm(visitor, "email=ann@example.org"))
        Assert.Contains("Name: please fill this in.", missing)
        Assert.Contains("Please agree to the terms and conditions.", missing)
        Assert.DoesNotContain("E-mail: please fill this in.", missing)
        ' With all required fields, Confirm redirects to the card page, which asks for 190.00 for
        ' the two tickets.
        Assert.Equal("/visWebPayment.aspx", Confirm(visitor, "name=Ann", "email=ann@example.org", "terms-conditions-agree=on").Headers.Location.OriginalString)
        Assert.Contains("Amount to pay: kr 190.00", GetPage(visitor, Payment))
    End Sub

    <Fact>
    Public Sub AValidCardPaysTheOrder()
        Dim visitor = VisitorAtPayment()
        ' An empty card number is reported as missing, and a two-digit security code breaks the
        ' 3-or-4-digit rule.
        Assert.Contains("Card number: please fill this in.", Text(Pay(visitor, "")))
        Assert.Contains("The security code must be 3 or 4 digits.", Text(Pay(visitor, "4111111111111111", cvc:="12")))
        Assert.Equal(Finish, Pay(visitor, "4111111111111111").Headers.Location.OriginalString)
        ' Same visitor as the call before. On a fresh order in DeclinedCardsShowTheReason, this
        ' number is refused instead.
        Assert.Equal(Finish, Pay(visitor, "4111111111111112").Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub DeclinedCardsShowTheReason()
        Dim visitor = VisitorAtPayment()
        Assert.Contains("The card number is not valid.", Text(Pay(visitor, "4111111111111112")))
        ' A past expiry year is refused with its own message.
        Assert.Contains("The card has expired.", Text(Pay(visitor, "4111111111111111", expiryYear:=2020)))
    End Sub

    <Fact>
    Public Sub ACardEnrolledIn3DSecureIsPaidAfterTheIssuerAuthenticates()
        Dim visitor = VisitorAtPayment()
        ' This card gets an auto-posting form aimed at the issuer endpoint, carrying PaReq, MD and
        ' TermUrl.
        Dim redirect = Text(Pay(visitor, "4000000000000002"))
        ' Reads the value attribute that directly follows a name attribute, and gives an empty
        ' string when there is none.
        Dim field = Function(html As String, name As String) Regex.Match(html, "name=""" & name & """ value=""([^""]*)""").Groups(1).Value
        Assert.Contains("action=""StandInIssuer.axd""", redirect)
        ' TermUrl must be absolute, built on the client's base address, and point at the wait
        ' page.
        Assert.StartsWith(New Uri(visitor.BaseAddress, "visWebPayment3DSecureWait.aspx").ToString(), field(redirect, "TermUrl"))
        ' Posts the three fields to the issuer as the redirect form would.
        Dim issuer = visitor.PostAsync("StandInIssuer.axd", New FormUrlEncodedContent(New Dictionary(Of String, String) From {
            {"PaReq", field(redirect, "PaReq")}, {"MD", field(redirect, "MD")}, {"TermUrl", field(redirect, "TermUrl")}})).Result.Content.ReadAsStringAsync().Result
        ' Takes the issuer's PaRes only if it ends in "|Y". Otherwise the capture is empty and the
        ' later posts fail.
        Dim authenticated = Regex.Match(issuer, "name=""PaRes"" value=""([^""]*\|Y)""").Groups(1).Value
        ' The wait page answers with a script that sends the form on to the 3-D Secure pay page.
        Dim wait = visitor.PostAsync("visWebPayment3DSecureWait.aspx", New FormUrlEncodedContent(New Dictionary(Of String, String) From {
            {"MD", field(redirect, "MD")}, {"PaRes", authenticated}})).Result.Content.ReadAsStringAsync().Result
        Assert.Contains("document.frmWebPayment3DSecureWait.action='visWebPayment3DSecurePay.aspx'", wait)
        Dim finished = visitor.PostAsync("visWebPayment3DSecurePay.aspx", New FormUrlEncodedContent(New Dictionary(Of String, String) From {
            {"MD", field(redirect, "MD")}, {"PaRes", authenticated}})).Result.Content.ReadAsStringAsync().Result
        ' A booking number written into the finish form shows the order was paid.
        Assert.Matches("document.frmWebPaymentFinish.bookingnumber.value='\d+';", finished)

        Dim refused = VisitorAtPayment()
        redirect = Text(Pay(refused, "4000000000000002"))
        ' On a fresh order the issuer is skipped, and a PaRes of PaReq plus "|N" is posted
        ' straight to the pay page, which redirects to the payment error page.
        Dim declined = refused.PostAsync("visWebPayment3DSecurePay.aspx", New FormUrlEncodedContent(New Dictionary(Of String, String) From {
            {"MD", field(redirect, "MD")}, {"PaRes", field(redirect, "PaReq") & "|N"}})).Result
        Assert.Equal("/visPaymentError.aspx?visLang=1", declined.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub CancellingOnThePaymentPageCancelsTheOrder()
        Dim visitor = VisitorAtPayment()
        ' The cancel button redirects to session cancellation, and the cart is empty afterwards.
        Assert.Equal("/CancelUserSession.aspx", PostBack(visitor, Payment, visitor.GetStringAsync(Payment).Result, "cancelOrder").Headers.Location.OriginalString)
        Assert.Contains("Your order is empty.", GetPage(visitor, "OrderCart.aspx"))
    End Sub

    <Fact>
    Public Sub ASavedCardPaysTheOrderAndTheBookingIsConfirmedByEmail()
        Const Tickets As String = "visSelectTickets.aspx?cinemacode=0002&txtSessionId=2001"
        ' A unique address per run lets Single find this test's mail among files the folder kept
        ' from earlier runs.
        Dim email = Guid.NewGuid().ToString("N") & "@example.org"
        Dim visitor = NewClient()
        PostBack(visitor, Tickets, visitor.GetStringAsync(Tickets).Result, "SignInWidget$signInButton", "username=bo@club.example", "password=ferry22")
        OrderTickets(visitor, Tickets, "ticket-0101;rid-;seq-0=1")
        ' Paying with a saved wallet token needs no card page: Confirm redirects straight to the
        ' confirmation.
        Dim paid = Confirm(visitor, "name=Bo", "email=" & email, "terms-conditions-agree=on", "payment-method=card-wallet", "card-in-wallet=WALLET-0002")
        Dim confirmation = Text(visitor.GetAsync(paid.Headers.Location.OriginalString).Result)
        Dim bookingNumber = Regex.Match(confirmation, "Booking number: <strong>(\d+)</strong>").Groups(1).Value
        Assert.NotEqual("", bookingNumber)
        Assert.DoesNotContain("could not be sent", confirmation)
        ' The mail to that address carries the booking number in its subject.
        Dim mail = IO.Directory.GetFiles(IO.Path.Combine(SiteFolder, "App_Data", "Mail")).Select(AddressOf IO.File.ReadAllText).Single(Function(m) m.Contains("To: " & email))
        Assert.Contains("Subject: Your norraNix booking " & bookingNumber, mail)
    End Sub

    <Fact>
    Public Sub ASavedCardIsDeletedFromTheWallet()
        Dim visitor = NewClient()
        Const Tickets As String = "visSelectTickets.aspx?cinemacode=0002&txtSessionId=2001"
        PostBack(visitor, Tickets, visitor.GetStringAsync(Tickets).Result, "SignInWidget$signInButton", "username=ann@club.example", "password=popcorn")
        OrderTickets(visitor, Tickets, "ticket-0101;rid-;seq-0=1")
        Assert.Contains("id=""wallet-WALLET-0001""", GetPage(visitor, "Confirm.aspx"))
        ' Calls the page method with a JSON token. Wait makes the deletion finish before the page
        ' is loaded again.
        visitor.PostAsync("Confirm.aspx/DeleteCardFromCardWallet", New StringContent("{""cardWalletToken"":""WALLET-0001""}", System.Text.Encoding.UTF8, "application/json")).Wait()
        Assert.DoesNotContain("id=""wallet-WALLET-0001""", GetPage(visitor, "Confirm.aspx"))
    End Sub

End Class
