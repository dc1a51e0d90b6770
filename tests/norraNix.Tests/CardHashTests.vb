''' <summary>
''' Posts card-hash details for the visitor's own user session to the store form, then checks that
''' the reply echoes the masked number and hash and reports them Valid. The reply is HTML-decoded
''' first, so its entities compare as plain text.
''' </summary>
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

End Class
