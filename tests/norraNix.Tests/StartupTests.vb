''' <summary>
''' Checks the running site's start, its error handling and its first cookie. Each test makes a
''' request, then reads the response or the site's shared log file in App_Data.
''' </summary>
Public Class StartupTests

    <Fact>
    Public Sub SiteStartsAndLogsItsStart()
        Dim client = NewClient()
        Dim response = client.GetAsync("visError.aspx").Result
        Assert.Equal(Net.HttpStatusCode.OK, response.StatusCode)
        Dim log = IO.File.ReadAllText(IO.Path.Combine(SiteFolder, "App_Data", "Logs", "InternetTicketing-Default.log"))
        Assert.Contains("Ticketing site starting", log)
    End Sub

    <Fact>
    Public Sub AnUnhandledErrorIsLoggedAndShowsTheErrorPage()
        Dim response = NewClient().GetAsync("no-such-page.aspx").Result
        ' An unknown page is answered with a redirect to the error page, and its name is written
        ' to the log.
        Assert.Equal(Net.HttpStatusCode.Found, response.StatusCode)
        Assert.Equal("/visError.aspx", response.Headers.Location.OriginalString)
        Dim log = IO.File.ReadAllText(IO.Path.Combine(SiteFolder, "App_Data", "Logs", "InternetTicketing-Default.log"))
        Assert.Contains("no-such-page.aspx", log)
    End Sub

    <Fact>
    Public Sub ANewVisitorIsGivenAUserSessionCookie()
        ' Built by hand rather than with NewClient, with redirects followed, only to read the
        ' cookie the site sets.
        Dim handler As New HttpClientHandler With {.CookieContainer = New Net.CookieContainer()}
        Dim client As New HttpClient(handler) With {.BaseAddress = New Uri(BaseUrl)}
        client.GetAsync("visError.aspx").Wait()
        Assert.NotNull(handler.CookieContainer.GetCookies(New Uri(BaseUrl))("visSessionID"))
    End Sub

End Class
