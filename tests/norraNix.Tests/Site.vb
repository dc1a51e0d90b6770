''' <summary>
''' The running site that ./test starts: its URL (SITE_URL) and its files.
''' </summary>
Public Module Site
    Public ReadOnly Property BaseUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080/").TrimEnd("/"c) & "/"

    ''' <summary>
    ''' The src folder of this checkout.
    ''' </summary>
    Public ReadOnly Property SiteFolder As String
        Get
            Dim folder = AppDomain.CurrentDomain.BaseDirectory
            While Not IO.File.Exists(IO.Path.Combine(folder, "src", "Web.config"))
                folder = IO.Path.GetDirectoryName(folder.TrimEnd("/"c))
            End While
            Return IO.Path.Combine(folder, "src")
        End Get
    End Property

    ''' <summary>
    ''' A client with its own cookies that does not follow redirects.
    ''' </summary>
    Public Function NewClient() As HttpClient
        Return New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New Net.CookieContainer()}) With {.BaseAddress = New Uri(BaseUrl)}
    End Function

    Public Function GetPage(client As HttpClient, url As String) As String
        Return Net.WebUtility.HtmlDecode(client.GetStringAsync(url).Result)
    End Function

    ''' <summary>
    ''' The value of a hidden form field of the page, e.g. __VIEWSTATE.
    ''' </summary>
    Public Function FormField(html As String, name As String) As String
        Dim match = Text.RegularExpressions.Regex.Match(html, "name=""" & name & """[^>]*value=""([^""]*)""")
        Return match.Groups(1).Value
    End Function

    ''' <summary>
    ''' Posts the page back as a click on the given control.
    ''' </summary>
    Public Function PostBack(client As HttpClient, url As String, html As String, eventTarget As String) As HttpResponseMessage
        Dim fields As New Dictionary(Of String, String) From {
            {"__VIEWSTATE", FormField(html, "__VIEWSTATE")}, {"__EVENTTARGET", eventTarget}, {"__EVENTARGUMENT", ""}}
        Return client.PostAsync(url, New FormUrlEncodedContent(fields)).Result
    End Function
End Module
