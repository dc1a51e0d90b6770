Imports System.Text.RegularExpressions

''' <summary>
''' Covers the end of a purchase: paying, following the finish page to the confirmation, and reading
''' the e-mail and SMS the site writes into App_Data folders. FollowToConfirmation does the finish
''' page's script's job of posting its form. The other tests cover a finish without payment,
''' repeated declines, an unknown gateway token and the visPost relay.
''' </summary>
Public Class FinishTests

    ''' <summary>
    ''' Follows the payment-finish page's self-posting form to the confirmation page, as its script does.
    ''' </summary>
    Friend Shared Function FollowToConfirmation(visitor As HttpClient, finish As String) As String
        Dim fields As New Dictionary(Of String, String)
        ' Collects every .name.value = 'text' assignment in the page's script as a form field, and
        ' a later field of the same name overwrites an earlier one. For
        ' document.frmPost.bookingno.value = '049048048048048049' the field is bookingno. The
        ' pattern allows at most one space on each side of =, and a value ends at its first single
        ' quote.
        For Each field As Match In Regex.Matches(finish, "\.(\w+)\.value\s?=\s?'([^']*)'")
            fields(field.Groups(1).Value) = field.Groups(2).Value
        Next
        ' The target is the third argument of the btnSubmit WebForm_DoPostback call, which the
        ' page writes with &quot; entities and which is decoded before use. Without a match the
        ' target is an empty string.
        Dim target = Net.WebUtility.HtmlDecode(Regex.Match(finish, "WebForm_DoPostback\(&quot;btnSubmit&quot;,&quot;&quot;,&quot;(.*?)&quot;").Groups(1).Value)
        Return Net.WebUtility.HtmlDecode(visitor.PostAsync(target, New FormUrlEncodedContent(fields)).Result.Content.ReadAsStringAsync().Result)
    End Function

    <Fact>
    Public Sub APaidOrderIsConfirmedByPageEmailAndSms()
        ' A fresh e-mail address and phone number let Single pick exactly this run's files from
        ' the shared Mail and Sms folders. Single throws if none or several match.
        Dim email = Guid.NewGuid().ToString("N") & "@example.org"
        Dim phone = "07" & New Random().Next(10000000, 99999999)
        Dim visitor = VisitorAtPayment("name=Ann", "email=" & email, "phone=" & phone, "terms-conditions-agree=on", "sms-confirmation-opt-in=on")
        Assert.Equal("/visWebPaymentFinish.aspx?visWebPay=Y", Pay(visitor, "4111111111111111").Headers.Location.OriginalString)
        Dim confirmation = FollowToConfirmation(visitor, visitor.GetStringAsync("visWebPaymentFinish.aspx?visWebPay=Y").Result)
        Dim bookingNumber = Regex.Match(confirmation, "Booking number: <strong>(\d+)</strong>").Groups(1).Value
        Assert.NotEqual("", bookingNumber)
        Assert.Contains("1 x Adult", confirmation)
        Assert.Contains("Total kr 95.00", confirmation)
        Assert.Contains("A confirmation has been sent to your e-mail address.", confirmation)
        Assert.Contains("Your ticket has been sent to your phone.", confirmation)

        Dim mail = IO.Directory.GetFiles(IO.Path.Combine(SiteFolder, "App_Data", "Mail")).Select(AddressOf IO.File.ReadAllText).Single(Function(m) m.Contains("To: " & email))
        Assert.Contains("Subject: Your norraNix booking " & bookingNumber, mail)
        ' The body follows the first blank line of the stored message and is read as
        ' Base64-encoded UTF-8 text.
        Dim body = Text.Encoding.UTF8.GetString(Convert.FromBase64String(mail.Substring(mail.IndexOf(vbCrLf & vbCrLf)).Trim()))
        Assert.Contains("Dear Ann,", body)
        Assert.Contains("<strong>" & bookingNumber & "</strong>", body)
        Assert.Contains("1 x Adult kr 90.00", body)
        ' The SMS is addressed in international form: a phone such as 0712345678 loses its leading
        ' 0 and gains 46, giving 46712345678.
        Dim sms = IO.Directory.GetFiles(IO.Path.Combine(SiteFolder, "App_Data", "Sms")).Select(AddressOf IO.File.ReadAllText).Single(Function(m) m.Contains("To: 46" & phone.Substring(1)))
        Assert.Contains("Booking " & bookingNumber & ".", sms)
        Assert.Contains("Moose on the Loose at norraNix Bygdegården", sms)
    End Sub

    <Fact>
    Public Sub AFinishWithoutPaymentGoesToThePaymentErrorPage()
        Dim visitor = VisitorAtPayment()
        Assert.Equal("/visPaymentError.aspx?visLang=1", visitor.GetAsync("visWebPaymentFinish.aspx").Result.Headers.Location.OriginalString)
        Const ErrorPage As String = "visPaymentError.aspx?visLang=1"
        Assert.Contains("Your payment could not be completed.", GetPage(visitor, ErrorPage))
        Assert.Contains("You cancelled the payment.", GetPage(visitor, ErrorPage & "&ErrCode=01"))
        Assert.Equal("/Confirm.aspx", PostBack(visitor, ErrorPage, visitor.GetStringAsync(ErrorPage).Result, "ibtnTryAgain").Headers.Location.OriginalString)
        Assert.Equal("/", PostBack(visitor, ErrorPage, visitor.GetStringAsync(ErrorPage).Result, "ibtnCancel").Headers.Location.OriginalString)
        Assert.Contains("Your order is empty.", GetPage(visitor, "OrderCart.aspx"))

        Dim declined = VisitorAtPayment()
        ' Three declined payments with the card ending 1112 use up the attempts, so the payment
        ' error page then redirects to MaxPaymentAttempts.
        For attempt = 1 To 3
            Pay(declined, "4111111111111112")
        Next
        Assert.Equal("/visError.aspx?AltMessage=MaxPaymentAttempts&visLang=1", declined.GetAsync(ErrorPage).Result.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub AnExternalReturnWithATokenTheGatewayDoesNotKnowGoesToThePaymentErrorPage()
        Dim visitor = VisitorAtPayment()
        ' A return naming this visitor's session but a token the gateway does not know ends at the
        ' payment error page with ErrCode=05.
        Assert.Equal("/visPaymentError.aspx?ErrCode=05", visitor.GetAsync("visWebPaymentFinish.aspx?userId=" & UserSessionId(visitor) & "&token=UNKNOWN").Result.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub ThePostPageRelaysTheBookingToTheConfirmationPage()
        Dim relay = NewClient().GetStringAsync("visPost.aspx?cinemaid=0001&bookingno=049048048048048049&txtMovieName=Northern%20Lights&visLang=1").Result
        Assert.Contains("document.frmPost.bookingno.value = '049048048048048049';", relay)
        Assert.Contains("document.frmPost.film.value = 'Northern Lights';", relay)
        Assert.Contains("visConfirmation.aspx?cinemaid=0001&amp;bookingnumber=049048048048048049&amp;visLang=1", relay)
    End Sub

End Class
