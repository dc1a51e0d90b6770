''' <summary>
''' Checks the sign-in widget on a ticket page. Signing in posts the widget's button with a username
''' and password, and success answers with a redirect back to the same page. Member-only ticket
''' types are then offered until the member signs out. A refused sign-in stays on the page and shows
''' the widget's message.
''' </summary>
Public Class SignInTests
    Private Const Tickets As String = "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1002"

    Private Shared Function SignIn(visitor As HttpClient, username As String, password As String) As HttpResponseMessage
        Return PostBack(visitor, Tickets, visitor.GetStringAsync(Tickets).Result, "SignInWidget$signInButton", "username=" & username, "password=" & password)
    End Function

    <Fact>
    Public Sub AMemberSignsInForMemberTicketsAndSignsOut()
        Dim visitor = NewClient()
        ' Ticket type 0006 is offered only to signed-in members.
        Assert.DoesNotContain("name=""ticket-0006;", GetPage(visitor, Tickets))
        Assert.Equal("/" & Tickets, SignIn(visitor, "ann@club.example", "popcorn").Headers.Location.OriginalString)
        Dim page = GetPage(visitor, Tickets)
        Assert.Contains("You are signed in to <em>norraNix Club</em>.", page)
        Assert.Contains("name=""ticket-0006;rid-;seq-0""", page)

        ' The switch-user button signs the member out and again redirects back to the ticket page.
        Assert.Equal("/" & Tickets, PostBack(visitor, Tickets, visitor.GetStringAsync(Tickets).Result, "SignedInWidget$switchUserButton").Headers.Location.OriginalString)
        page = GetPage(visitor, Tickets)
        Assert.Contains("Members sign in for member prices and points.", page)
        Assert.DoesNotContain("name=""ticket-0006;", page)
    End Sub

    <Fact>
    Public Sub AWrongPasswordShowsTheWidgetsError()
        ' The password differs from the member's only in case, so the check is case-sensitive.
        Dim refused = SignIn(NewClient(), "bo@club.example", "Ferry22")
        Assert.Equal(Net.HttpStatusCode.OK, refused.StatusCode)
        Assert.Contains("The e-mail address or password is not right.", refused.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub ASignedInMemberIsWelcomedAndKeptSignedInOnTheExternalPaymentsConfirmPage()
        Dim visitor = NewClient()
        SignIn(visitor, "ann@club.example", "popcorn")
        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0002&txtSessionId=2001", "ticket-0101;rid-;seq-0=1")
        ' The visitor's session id is passed in visUserID, matching how the external gateway
        ' returns to this signed-in order.
        Dim page = GetPage(visitor, "visWebPaymentConfirm.aspx?visPayerID=PAYER1&visAuthID=AUTH1&visCardType=EXTERNAL&visUserID=" & UserSessionId(visitor))
        Assert.Matches("Welcome\s+Ann", Text.RegularExpressions.Regex.Replace(page, "<[^>]+>", " "))
    End Sub

End Class
