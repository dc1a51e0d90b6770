Public Class CardHashTests
    Private Const Store As String = "CreditCardHash/StoreCardHashDetails/"

    Private Shared Function Post(visitor As HttpClient, userSessionId As String, cardHash As String) As String
        Dim fields As New Dictionary(Of String, String) From {{"UserSessionId", userSessionId}, {"CardHash", cardHash}, {"MaskedCardNumber", "411111******1111"}, {"CardType", "VISA"}}
        Return Net.WebUtility.HtmlDecode(visitor.PostAsync(Store, New FormUrlEncodedContent(fields)).Result.Content.ReadAsStringAsync().Result)
    End Function

    <Fact>
    Public Sub CardHashDetailsForTheVisitorsOwnSessionAreValid()
        Dim visitor = NewClient()
        visitor.GetAsync("visError.aspx").Wait()
        Dim page = Post(visitor, UserSessionId(visitor), "9F86D081884C7D65")
        Assert.Contains("<dd>411111******1111</dd>", page)
        Assert.Contains("<dd>9F86D081884C7D65</dd>", page)
        Assert.Contains("<p class=""result"">Valid</p>", page)
    End Sub

    <Fact>
    Public Sub CardHashDetailsForAnotherSessionOrIncompleteAreNotValid()
        Dim visitor = NewClient()
        visitor.GetAsync("visError.aspx").Wait()
        Assert.Contains("Not valid: The card hash details are for another user session.", Post(visitor, "someone-else", "9F86D081884C7D65"))
        Assert.Contains("Not valid: The card hash details are incomplete.", Post(visitor, UserSessionId(visitor), ""))
    End Sub

    <Fact>
    Public Sub EveryRequestCarriesAUserSessionId()
        Dim visitor = NewClient()
        Dim first = visitor.GetAsync("Images/paynow.gif").Result
        Assert.Contains(first.Headers.GetValues("Set-Cookie"), Function(cookie) cookie.StartsWith("visSessionID="))
        Dim again = visitor.GetAsync("Images/cancel.gif").Result
        Assert.False(again.Headers.Contains("Set-Cookie"))
        Assert.Equal(32, UserSessionId(visitor).Length)
    End Sub

End Class
