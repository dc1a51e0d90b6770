' Stand-in for the cinema's browsing site (see the README), which is not part of this project: the
' site's home, sessions and new-session addresses ("/") lead here. It lists the stand-in's cinemas
' (only the one ?cinemacode= names, when given) with their sessions still to come, each linked to
' its ticket page, in the visitor's language (visLang=2: the alternate names). Served by the site's
' host as StandInSessions.aspx, which nginx shows at "/".
Imports System.Globalization

Namespace Global.StandIn

    Public Class SessionsPage
        Implements IHttpHandler

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim server = CinemaServer.Current
            Dim alternate = context.Request("visLang") = "2"
            Dim cinemaCode = context.Request("cinemacode")
            Dim html As New System.Text.StringBuilder("<!DOCTYPE html><html><head><meta charset=""utf-8"" /><title>Sessions</title></head><body>")
            For Each cinema In server.Cinemas.Where(Function(c) Not c.IsGiftStore AndAlso (String.IsNullOrEmpty(cinemaCode) OrElse c.Id = cinemaCode))
                html.Append("<h2>" & HttpUtility.HtmlEncode(If(alternate, cinema.NameAlt, cinema.Name)) & "</h2><ul>")
                For Each session In server.Sessions.Where(Function(s) s.CinemaId = cinema.Id AndAlso s.Showtime > Date.Now).OrderBy(Function(s) s.Showtime)
                    Dim film = server.Films.First(Function(f) f.Id = session.FilmId)
                    Dim url = "visSelectTickets.aspx?cinemacode=" & HttpUtility.UrlEncode(cinema.Id) & "&txtSessionId=" & session.Id & If(alternate, "&visLang=2", "")
                    html.Append("<li><a href=""" & HttpUtility.HtmlAttributeEncode(url) & """>" & HttpUtility.HtmlEncode(If(alternate, film.TitleAlt, film.Title)) & "</a> " &
                        session.Showtime.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture) & "</li>")
                Next
                html.Append("</ul>")
            Next
            context.Response.ContentType = "text/html"
            context.Response.Write(html.Append("</body></html>").ToString())
        End Sub
    End Class

End Namespace
