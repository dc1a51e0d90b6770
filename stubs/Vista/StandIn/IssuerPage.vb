' Stand-in for a card issuer's 3-D Secure page (see the README): the payment page posts PaReq, MD and
' TermUrl here; the card holder authenticates or cancels, and the answer goes back to TermUrl as PaRes
' ("<PaReq>|Y" or "<PaReq>|N") with MD unchanged. Served by the site's host as StandInIssuer.axd.

Namespace Global.StandIn

    Public Class IssuerPage
        Implements IHttpHandler

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim form = context.Request.Form
            Dim encode = Function(value As String) HttpUtility.HtmlAttributeEncode(If(value, ""))
            context.Response.ContentType = "text/html"
            context.Response.Write("<!DOCTYPE html><html><head><meta charset=""utf-8"" /><title>Card issuer</title></head><body>" &
                "<h1>Card issuer: confirm it is you</h1><form method=""post"" action=""" & encode(form("TermUrl")) & """>" &
                "<input type=""hidden"" name=""MD"" value=""" & encode(form("MD")) & """ />" &
                "<button type=""submit"" name=""PaRes"" value=""" & encode(form("PaReq") & "|Y") & """>Authenticate</button> " &
                "<button type=""submit"" name=""PaRes"" value=""" & encode(form("PaReq") & "|N") & """>Cancel</button></form></body></html>")
        End Sub
    End Class

End Namespace
