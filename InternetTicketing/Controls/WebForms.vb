Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports InternetTicketing.Domain
Imports InternetTicketing.Infrastructure
Imports Vista.Connect
Imports Vista.Connect.Services
Imports Vista.Web
Imports Vista.Web.Language
Imports Ninject

Namespace Controls.WebForms

    Public Class BreadcrumbClickEventArgs
        Inherits EventArgs

        Public Sub New([step] As Breadcrumb.Step)
            Me.Step = [step]
        End Sub

        Public ReadOnly Property [Step] As Breadcrumb.Step
    End Class

    ''' <summary>
    ''' The steps of the ticketing process; a step the visitor may go to posts back and raises Click.
    ''' Step names are texts of section [Breadcrumb].
    ''' </summary>
    Public Class BreadcrumbControl
        Inherits WebControl
        Implements IPostBackEventHandler

        Public Property Breadcrumb As Breadcrumb

        Public Event Click(sender As Object, e As BreadcrumbClickEventArgs)

        Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            RaiseEvent Click(Me, New BreadcrumbClickEventArgs(CType(CInt(eventArgument), Breadcrumb.Step)))
        End Sub

        ''' <summary>
        ''' The text key of a step; the step enumeration has several names for one step.
        ''' </summary>
        Private Shared Function StepKey([step] As Breadcrumb.Step) As String
            Select Case [step]
                Case Breadcrumb.Step.Tickets
                    Return "Tickets"
                Case Breadcrumb.Step.Seating
                    Return "Seating"
                Case Breadcrumb.Step.Concessions
                    Return "Concessions"
                Case Else
                    Return "Confirm"
            End Select
        End Function

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            If Breadcrumb Is Nothing Then Return
            writer.Write("<ol id=""" & ClientID & """ class=""breadcrumb"">")
            For Each [step] In Breadcrumb.GetSteps()
                Dim name = HttpUtility.HtmlEncode(LanguageManager.GetText("Breadcrumb", StepKey([step])))
                If [step] = Breadcrumb.CurrentStep Then
                    writer.Write("<li class=""current"">" & name & "</li>")
                ElseIf Breadcrumb.IsNavigable([step]) Then
                    writer.Write("<li><a href=""" & HttpUtility.HtmlAttributeEncode(Page.ClientScript.GetPostBackClientHyperlink(Me, CInt([step]).ToString())) & """>" & name & "</a></li>")
                Else
                    writer.Write("<li class=""disabled"">" & name & "</li>")
                End If
            Next
            writer.Write("</ol>")
        End Sub
    End Class

    ''' <summary>
    ''' The time the order has left, counting down in the browser, which goes to TimeoutUrl at zero.
    ''' </summary>
    Public Class CountdownControl
        Inherits WebControl

        Public Property OrderTimeTracker As OrderTimeTracker
        Public Property TimeoutUrl As String

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            If OrderTimeTracker Is Nothing Then Return
            Dim secondsLeft = OrderTimeTracker.SecondsLeft
            writer.Write(String.Format("<span id=""{0}"" class=""countdown"" data-seconds-left=""{1}"">{2:00}:{3:00}</span>", ClientID, secondsLeft, secondsLeft \ 60, secondsLeft Mod 60))
            writer.Write(String.Format("<script>(function () {{ var left = {0}, el = document.getElementById('{1}'); var tick = function () {{ " &
                "if (left <= 0) {{ window.location = '{2}'; return; }} left--; el.innerHTML = ('0' + Math.floor(left / 60)).slice(-2) + ':' + ('0' + left % 60).slice(-2); " &
                "setTimeout(tick, 1000); }}; setTimeout(tick, 1000); }})();</script>", secondsLeft, ClientID, HttpUtility.JavaScriptStringEncode(ResolveUrl(If(TimeoutUrl, "")))))
        End Sub
    End Class

    ''' <summary>
    ''' The order: its sessions with their tickets, the booking fee and the total. Texts are of
    ''' section [Cart].
    ''' </summary>
    Public Class CartControl
        Inherits WebControl

        Public Enum Mode
            AdmitOneCheckout
            OnlineStoreCheckout
        End Enum

        Public Property Order As Vista.Connect.Order
        Public Property CurrentSession As Session
        Public Property CurrentSessionName As String
        Public Property HideTickets As Boolean
        Public Property RenderMode As Mode
        Public Property [ReadOnly] As Boolean

        Private Shared Function Text(key As String, defaultText As String) As String
            Return HttpUtility.HtmlEncode(LanguageManager.GetText("Cart", key, defaultText))
        End Function

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim formatter = DependencyModule.Kernel.Get(Of IFormattingService)()
            Dim isPrimary = Not LanguageManager.UseAltLang
            writer.Write("<div id=""" & ClientID & """ class=""cart""><h2>" & Text("Title", "Your order") & "</h2>")
            If Order Is Nothing OrElse Not Order.AllTickets.Any() Then
                If CurrentSession IsNot Nothing Then writer.Write("<p class=""cart-session"">" & HttpUtility.HtmlEncode(CurrentSessionName) & "</p>")
                writer.Write("<p class=""cart-empty"">" & Text("Empty", "Your order is empty.") & "</p></div>")
                Return
            End If
            For Each orderSession In Order.Sessions.Where(Function(s) s.Tickets.Any())
                writer.Write("<div class=""cart-session""><h3>" & HttpUtility.HtmlEncode(orderSession.Session.FilmTitle.GetTranslation(isPrimary)) & "</h3>")
                writer.Write("<p>" & HttpUtility.HtmlEncode(orderSession.Session.Showtime.ToString("yyyy-MM-dd HH:mm") & ", " & orderSession.Session.ScreenName.GetTranslation(isPrimary)) & "</p>")
                If Not HideTickets Then
                    writer.Write("<ul class=""cart-tickets"">")
                    For Each ticketGroup In orderSession.Tickets.GroupBy(Function(t) t.TicketTypeCode & "|" & t.PriceEachInCents & "|" & t.VoucherBarcode)
                        Dim first = ticketGroup.First()
                        Dim seats = String.Join(", ", ticketGroup.SelectMany(Function(t) t.Seats))
                        writer.Write(String.Format("<li><span class=""cart-ticket"">{0} x {1}</span> <span class=""cart-price"">{2}</span>{3}</li>",
                            ticketGroup.Count(), HttpUtility.HtmlEncode(first.GetDisplayDescription().GetTranslation(isPrimary)),
                            formatter.FormatCurrency(ticketGroup.Sum(Function(t) CLng(t.PriceEachInCents)), True, Nothing, True),
                            If(seats = "", "", " <span class=""cart-seats"">" & HttpUtility.HtmlEncode(seats) & "</span>")))
                    Next
                    writer.Write("</ul>")
                End If
                writer.Write("</div>")
            Next
            writer.Write("<p class=""cart-booking-fee"">" & Text("BookingFee", "Booking fee") & " <span>" & formatter.FormatCurrency(Order.BookingFeeInCents, True, Nothing, True) & "</span></p>")
            writer.Write("<p class=""cart-total"">" & Text("Total", "Total") & " <span>" & formatter.FormatCurrency(Order.TotalPrice, True, Nothing, True) & "</span></p></div>")
        End Sub
    End Class

End Namespace
