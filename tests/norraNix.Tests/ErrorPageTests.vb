''' <summary>
''' Checks visError.aspx: the text each AltMessage value shows, the language-2 texts, and where its
''' Back button leads.
''' </summary>
Public Class ErrorPageTests

    <Fact>
    Public Sub EachAltMessageShowsItsOwnText()
        Dim client = NewClient()
        Assert.Contains("There are no tickets available for the session you selected.", GetPage(client, "visError.aspx?AltMessage=NoTickets"))
        Assert.Contains("Online ticket sales for this cinema are closed", GetPage(client, "visError.aspx?AltMessage=closedcinema"))
        Assert.Contains("maximum number of payment attempts", GetPage(client, "visError.aspx?AltMessage=MaxPaymentAttempts"))
        Assert.Contains("An error occurred while processing your request.", GetPage(client, "visError.aspx"))
        ' The Contact query value is URL-decoded and placed into the contact sentence as given.
        Assert.Contains("Please contact the box office on 555 0100.", GetPage(client, "visError.aspx?AltMessage=expaymentconnector&Contact=the%20box%20office%20on%20555%200100"))
    End Sub

    <Fact>
    Public Sub Language2ShowsTheAlternateTexts()
        ' With visLang=2 both the message and the home link come out in the alternate language.
        Dim page = GetPage(NewClient(), "visError.aspx?AltMessage=SessionNotExist&visLang=2")
        Assert.Contains("Föreställningen du valde finns inte.", page)
        Assert.Contains("Till startsidan", page)
    End Sub

    <Fact>
    Public Sub BackGoesToTheHomePageOrTheShop()
        Dim client = NewClient()
        Dim page = client.GetStringAsync("visError.aspx?AltMessage=NoTickets").Result
        ' Back posts from the page just fetched. From an AltMessage page it goes home, while
        ' mode=shop shows Try again and returns to visShop.aspx.
        Dim response = PostBack(client, "visError.aspx?AltMessage=NoTickets", page, "ibtnBack")
        Assert.Equal("/", response.Headers.Location.OriginalString)

        page = client.GetStringAsync("visError.aspx?mode=shop").Result
        Assert.Contains("Try again", page)
        response = PostBack(client, "visError.aspx?mode=shop", page, "ibtnBack")
        Assert.Equal("/visShop.aspx", response.Headers.Location.OriginalString)
    End Sub

End Class
