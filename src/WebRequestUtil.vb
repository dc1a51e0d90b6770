' Sends a form-encoded POST to a URL and returns the response body decoded as UTF-8. PostForm
' turns its string into UTF-8 bytes and passes them to Post. Post writes the bytes to the request
' stream, closes it, and then blocks until it has read the whole response.
Imports Microsoft.VisualBasic
Imports System.Net
Imports System.IO
Imports System.Text

Public Class WebRequestUtil

    Public Function PostForm(FormPostData As String, Url As String) As String

        Return Post(System.Text.Encoding.UTF8.GetBytes(FormPostData), Url)

    End Function

    Public Function Post(PostData() As Byte, Url As String) As String

        Dim strResponse As String

        ' Prepare web request...
        Dim myRequest As HttpWebRequest = DirectCast(HttpWebRequest.Create(Url), HttpWebRequest)
        myRequest.Method = "POST"
        myRequest.ContentType = "application/x-www-form-urlencoded"
        ' ContentLength must equal the number of bytes written below, or the request fails.
        myRequest.ContentLength = PostData.Length
        ' Timeout is in milliseconds, so 500000 is about 8.3 minutes.
        myRequest.Timeout = 500000
        Dim newStream As Stream = myRequest.GetRequestStream()

        ' Send the data.
        newStream.Write(PostData, 0, PostData.Length)
        newStream.Close()

        ' Get the response...
        Dim myResponse As HttpWebResponse = DirectCast(myRequest.GetResponse(), HttpWebResponse)
        Using sr As New StreamReader(myResponse.GetResponseStream(), System.Text.Encoding.UTF8)
            strResponse = sr.ReadToEnd()
        End Using

        Return strResponse

    End Function

End Class
