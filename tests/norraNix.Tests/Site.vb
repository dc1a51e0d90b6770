Imports System.Text.RegularExpressions

' The tests share one running site and its seats and members, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The running site that ./test starts: its URL (SITE_URL) and its files.
''' </summary>
Public Module Site
    Public ReadOnly Property BaseUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080/").TrimEnd("/"c) & "/"

    ''' <summary>The copy of the site set up for seat-first ordering.</summary>
    Public ReadOnly Property SeatFirstBaseUrl As String = If(Environment.GetEnvironmentVariable("SEAT_FIRST_SITE_URL"), "http://127.0.0.1:8092/").TrimEnd("/"c) & "/"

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
    Public Function NewClient(Optional baseUrl As String = Nothing) As HttpClient
        Dim cookies As New Net.CookieContainer()
        Dim client = New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = cookies}) With {.BaseAddress = New Uri(If(baseUrl, Site.BaseUrl))}
        _cookies.Add(client, cookies)
        Return client
    End Function

    Private ReadOnly _cookies As New Runtime.CompilerServices.ConditionalWeakTable(Of HttpClient, Net.CookieContainer)

    ''' <summary>The user session id the site gave the client (its visSessionID cookie).</summary>
    Public Function UserSessionId(client As HttpClient) As String
        Dim cookies As Net.CookieContainer = Nothing
        _cookies.TryGetValue(client, cookies)
        Return cookies.GetCookies(client.BaseAddress)("visSessionID").Value
    End Function

    ''' <summary>
    ''' Orders tickets ("ticket-code;rid-;seq-0=quantity") on a session's ticket page.
    ''' </summary>
    Public Function OrderTickets(client As HttpClient, url As String, ParamArray tickets As String()) As HttpResponseMessage
        Return PostBack(client, url, client.GetStringAsync(url).Result, "ibtnOrderTickets", tickets)
    End Function

    Public Function GetPage(client As HttpClient, url As String) As String
        Return Net.WebUtility.HtmlDecode(client.GetStringAsync(url).Result)
    End Function

    ''' <summary>
    ''' Posts the page back as a click on the given control, with the page's hidden and text fields
    ''' and the given "name=value" ones.
    ''' </summary>
    Public Function PostBack(client As HttpClient, url As String, html As String, eventTarget As String, ParamArray fields As String()) As HttpResponseMessage
        Dim form As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(html, "<input[^>]*>")
            Dim name = Regex.Match(input.Value, "name=""([^""]*)""")
            Dim type = Regex.Match(input.Value, "type=""([^""]*)""").Groups(1).Value
            If name.Success AndAlso (type = "hidden" OrElse type = "text") Then
                form(name.Groups(1).Value) = Net.WebUtility.HtmlDecode(Regex.Match(input.Value, "value=""([^""]*)""").Groups(1).Value)
            End If
        Next
        form("__EVENTTARGET") = eventTarget
        form("__EVENTARGUMENT") = ""
        For Each field In fields
            form(field.Substring(0, field.IndexOf("="c))) = field.Substring(field.IndexOf("="c) + 1)
        Next
        Return client.PostAsync(url, New FormUrlEncodedContent(form)).Result
    End Function

    ''' <summary>
    ''' Posts JSON as the pages' scripts do: to a page method (page.aspx/Method) as application/json,
    ''' and to a page's own operations (?op=) as text/plain.
    ''' </summary>
    Public Function PostJson(client As HttpClient, url As String, json As String) As String
        Return client.PostAsync(url, New StringContent(json, Text.Encoding.UTF8, If(url.Contains("?op="), "text/plain", "application/json"))).Result.Content.ReadAsStringAsync().Result
    End Function
    Public Const Payment As String = "visWebPayment.aspx"

    ''' <summary>A visitor whose order of one ticket (kr 95.00) has gone from the confirm page to payment.</summary>
    Public Function VisitorAtPayment(ParamArray confirmFields As String()) As HttpClient
        Dim visitor = NewClient()
        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0002&txtSessionId=2001", "ticket-0101;rid-;seq-0=1")
        Confirm(visitor, If(confirmFields.Length = 0, {"name=Ann", "email=ann@example.org", "terms-conditions-agree=on"}, confirmFields))
        Return visitor
    End Function

    Public Function Confirm(visitor As HttpClient, ParamArray fields As String()) As HttpResponseMessage
        Return PostBack(visitor, "Confirm.aspx", visitor.GetStringAsync("Confirm.aspx").Result, "next", fields)
    End Function

    ''' <summary>Posts the payment page's card form.</summary>
    Public Function Pay(visitor As HttpClient, cardNumber As String, Optional expiryYear As Integer = 2030, Optional cvc As String = "123") As HttpResponseMessage
        Return PostBack(visitor, Payment, visitor.GetStringAsync(Payment).Result, "pay", "card-type=VISA", "card-name=Ann", "card-number=" & cardNumber, "card-cvc=" & cvc,
                        "card-expiry=" & expiryYear & "-05-01", "card-expiry-month=05", "card-expiry-year=" & expiryYear)
    End Function
End Module
