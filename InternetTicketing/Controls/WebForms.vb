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

    ''' <summary>
    ''' Passes the step the visitor clicked in the breadcrumb to the Click handlers.
    ''' </summary>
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

        ''' <summary>
        ''' When this is Nothing, the control renders no markup at all.
        ''' </summary>
        Public Property Breadcrumb As Breadcrumb

        Public Event Click(sender As Object, e As BreadcrumbClickEventArgs)

        ''' <summary>
        ''' The argument is the step's integer value, which Render wrote into the postback link, and
        ''' it is turned back into the step. For example, a link built with "2" raises Click with
        ''' the step whose value is 2. A non-numeric argument makes CInt throw.
        ''' </summary>
        Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            RaiseEvent Click(Me, New BreadcrumbClickEventArgs(CType(CInt(eventArgument), Breadcrumb.Step)))
        End Sub

        ''' <summary>
        ''' The text key of a step; the step enumeration has several names for one step.
        ''' </summary>
        Private Shared Function StepKey([step] As Breadcrumb.Step) As String
            ' Any step other than Tickets, Seating and Concessions falls to "Confirm", so all
            ' later steps share the Confirm text.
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

        ''' <summary>
        ''' Each step from GetSteps becomes one list item of three kinds. The current step is plain
        ''' text with class current, a navigable step is a postback link, and any other step gets
        ''' class disabled. The current-step test comes first, so the current step is never a link
        ''' even if it is navigable.
        ''' </summary>
        Protected Overrides Sub Render(writer As HtmlTextWriter)
            If Breadcrumb Is Nothing Then Return
            writer.Write("<ol id=""" & ClientID & """ class=""breadcrumb"">")
            For Each [step] In Breadcrumb.GetSteps()
                Dim name = HttpUtility.HtmlEncode(LanguageManager.GetText("Breadcrumb", StepKey([step])))
                If [step] = Breadcrumb.CurrentStep Then
                    writer.Write("<li class=""current"">" & name & "</li>")
                ElseIf Breadcrumb.IsNavigable([step]) Then
                    ' GetPostBackClientHyperlink gives a script URL that posts back to this
                    ' control with the step number as its argument. It is attribute-encoded
                    ' because it contains quotes and sits inside href.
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
        ''' <summary>
        ''' This may be an app-relative "~/" path, which ResolveUrl turns into a browser path.
        ''' Nothing becomes an empty string.
        ''' </summary>
        Public Property TimeoutUrl As String

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            If OrderTimeTracker Is Nothing Then Return
            ' SecondsLeft is read once, so the server-rendered text and the script both start from
            ' the same value.
            Dim secondsLeft = OrderTimeTracker.SecondsLeft
            ' The first display is minutes:seconds padded to two digits. For example, 125 seconds
            ' gives 125 \ 60 = 2 and 125 Mod 60 = 5, which shows as "02:05".
            writer.Write(String.Format("<span id=""{0}"" class=""countdown"" data-seconds-left=""{1}"">{2:00}:{3:00}</span>", ClientID, secondsLeft, secondsLeft \ 60, secondsLeft Mod 60))
            ' Every second the script decrements the count and redraws it. At the first tick that
            ' finds the count at zero, it goes to the timeout URL, so an order with 0 seconds left
            ' redirects after one second. The doubled braces escape String.Format, and the URL is
            ' JavaScript-string-encoded because it sits in a single-quoted literal. The script's
            ' slice(-2) keeps only the last two minute digits.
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
            ConfirmOrder
            ResumeConcessions
            GiftStore
        End Enum

        Public Property Order As Vista.Connect.Order
        ''' <summary>
        ''' Only tested against Nothing. When set, an empty cart still shows CurrentSessionName.
        ''' </summary>
        Public Property CurrentSession As Session
        Public Property CurrentSessionName As String
        ''' <summary>
        ''' Hides only the ticket lists. Concessions, the fee and the total are still shown.
        ''' </summary>
        Public Property HideTickets As Boolean
        Public Property RenderMode As Mode
        ''' <summary>
        ''' When True, the change-seats link is left out.
        ''' </summary>
        Public Property [ReadOnly] As Boolean

        ''' <summary>
        ''' Looks up a text of section Cart, or uses the default, and returns it already
        ''' HTML-encoded, so callers must not encode it again.
        ''' </summary>
        Private Shared Function Text(key As String, defaultText As String) As String
            Return HttpUtility.HtmlEncode(LanguageManager.GetText("Cart", key, defaultText))
        End Function

        ''' <summary>
        ''' Three outcomes are checked in order. An order with gift-store concessions shows only
        ''' those, with no tickets. No order, or an order without tickets, shows the empty message.
        ''' Otherwise the order is mapped through CartMapper and listed session by session.
        ''' </summary>
        Protected Overrides Sub Render(writer As HtmlTextWriter)
            ' The formatter and the mapper are resolved from the kernel on each render.
            Dim formatter = DependencyModule.Kernel.Get(Of IFormattingService)()
            ' The same language choice is passed to the translations and to the change-seats URL.
            Dim isPrimary = Not LanguageManager.UseAltLang
            writer.Write("<div id=""" & ClientID & """ class=""cart""><h2>" & Text("Title", "Your order") & "</h2>")
            If Order IsNot Nothing AndAlso Order.GiftStoreConcessions.Any() Then
                RenderGiftStoreConcessions(writer, formatter, isPrimary)
                Return
            End If
            If Order Is Nothing OrElse Not Order.AllTickets.Any() Then
                If CurrentSession IsNot Nothing Then writer.Write("<p class=""cart-session"">" & HttpUtility.HtmlEncode(CurrentSessionName) & "</p>")
                ' Closes the div opened above, because the Return skips the closing tags written
                ' at the end.
                writer.Write("<p class=""cart-empty"">" & Text("Empty", "Your order is empty.") & "</p></div>")
                Return
            End If
            ' The mapper leaves out sessions without tickets, so such sessions do not appear here.
            Dim cart = DependencyModule.Kernel.Get(Of Cart.CartMapper)().MapToCartViewModel(Order, isPrimary)
            For Each cartSession In cart.Sessions
                writer.Write("<div class=""cart-session""><h3>" & HttpUtility.HtmlEncode(cartSession.FilmTitle) & "</h3>")
                writer.Write("<p>" & HttpUtility.HtmlEncode(cartSession.ShowTime.ToString("yyyy-MM-dd HH:mm") & ", " & cartSession.ScreenName) & "</p>")
                If Not HideTickets Then
                    writer.Write("<ul class=""cart-tickets"">")
                    For Each ticket In cartSession.Tickets
                        ' Each row is "quantity x description" followed by the line's formatted
                        ' total. The seats span is added only when Seats is non-empty, and a
                        ' Nothing value compares equal to "" in this test.
                        writer.Write(String.Format("<li><span class=""cart-ticket"">{0} x {1}</span> <span class=""cart-price"">{2}</span>{3}</li>",
                            ticket.Quantity, HttpUtility.HtmlEncode(ticket.Description), formatter.FormatCurrency(ticket.TotalPriceInCents, True, Nothing, True),
                            If(ticket.Seats = "", "", " <span class=""cart-seats"">" & HttpUtility.HtmlEncode(ticket.Seats) & "</span>")))
                    Next
                    writer.Write("</ul>")
                End If
                writer.Write("<ul class=""cart-concessions"">")
                For Each concession In cartSession.Concessions
                    writer.Write(String.Format("<li><span class=""cart-concession"">{0} x {1}</span> <span class=""cart-price"">{2}</span></li>",
                        concession.Quantity, HttpUtility.HtmlEncode(concession.Description), formatter.FormatCurrency(concession.TotalPriceInCents, True, Nothing, True)))
                Next
                writer.Write("</ul>")
                If cartSession.IsDisplayingChangeSeatsLink AndAlso Not [ReadOnly] Then
                    ' The onclick opens the dialog on the seats popup URL for this session,
                    ' resolved from "~/" and attribute-encoded. The "return false" stops the "#"
                    ' link from moving the page.
                    writer.Write("<a class=""cart-change-seats"" href=""#"" onclick=""Vista.Cart.SelectSeatsDialog.open('" &
                        HttpUtility.HtmlAttributeEncode(ResolveUrl("~/" & Infrastructure.Routing.TicketingUrls.GetSelectSeatsPopupUrl(CStr(cartSession.SessionId), isPrimary))) & "'); return false;"">" &
                        Text("ChangeSeats", "Change seats") & "</a>")
                End If
                writer.Write("</div>")
            Next
            writer.Write("<p class=""cart-booking-fee"">" & Text("BookingFee", "Booking fee") & " <span>" & formatter.FormatCurrency(cart.BookingFeeInCents, True, Nothing, True) & "</span></p>")
            writer.Write("<p class=""cart-total"">" & Text("Total", "Total") & " <span>" & formatter.FormatCurrency(cart.TotalInCents, True, Nothing, True) & "</span></p></div>")
            ' The dialog script is written only on this path. The empty cart and the gift store
            ' never render a change-seats link, so they do not need it.
            writer.Write(DialogScript)
        End Sub

        ''' <summary>The gift-store items, a gift with its recipient, then the delivery fee and the total.</summary>
        Private Sub RenderGiftStoreConcessions(writer As HtmlTextWriter, formatter As IFormattingService, isPrimary As Boolean)
            ' Called only when Order is set. It closes the div that Render opened.
            writer.Write("<ul class=""cart-gift-store"">")
            For Each concession In Order.GiftStoreConcessions
                ' The delivery is matched by code, and the first match wins. When there is no
                ' match, no gift line is written.
                Dim delivery = Order.Deliveries.FirstOrDefault(Function(d) d.Code = concession.DeliveryCode)
                writer.Write(String.Format("<li><span class=""cart-concession"">{0} x {1}</span> <span class=""cart-price"">{2}</span>{3}</li>",
                    concession.Quantity, HttpUtility.HtmlEncode(concession.GetDisplayDescription().GetTranslation(isPrimary)),
                    formatter.FormatCurrency(CLng(concession.Quantity) * concession.PriceInCents, True, Nothing, True),
                    If(concession.IsGift AndAlso delivery IsNot Nothing, " <span class=""cart-gift"">" & Text("GiftFor", "A gift for") & " " &
                        HttpUtility.HtmlEncode(delivery.DeliveryAddress.Name & " <" & delivery.DeliveryAddress.Email & ">") & "</span>", "")))
            Next
            writer.Write("</ul>")
            ' The delivery line appears only when the freight is above zero. This list has no
            ' booking-fee line.
            If Order.FreightValueInCents > 0 Then
                writer.Write("<p class=""cart-delivery"">" & Text("Delivery", "Delivery") & " <span>" & formatter.FormatCurrency(Order.FreightValueInCents, True, Nothing, True) & "</span></p>")
            End If
            writer.Write("<p class=""cart-total"">" & Text("Total", "Total") & " <span>" & formatter.FormatCurrency(Order.TotalPrice, True, Nothing, True) & "</span></p></div>")
        End Sub

        ''' <summary>
        ''' Opens the change-seats page over the page in a frame; the page closes it when the seats are
        ''' saved, and the cart is shown again.
        ''' </summary>
        Private Const DialogScript As String =
            "<script>window.Vista = window.Vista || {}; Vista.Cart = Vista.Cart || {}; Vista.Cart.SelectSeatsDialog = {" &
            "open: function (url) { var frame = document.createElement('iframe'); frame.id = 'select-seats-dialog'; frame.src = url; " &
            "frame.style.cssText = 'position:fixed;top:5%;left:5%;width:90%;height:90%;background:#fff;border:1px solid #888'; document.body.appendChild(frame); }, " &
            "close: function () { var frame = document.getElementById('select-seats-dialog'); if (frame) frame.parentNode.removeChild(frame); window.location.reload(); } };</script>"
    End Class

    ''' <summary>
    ''' The master page's header: the navigation menu, its selected item marked, and the site groups with
    ''' the visitor's one marked.
    ''' </summary>
    Public Class HeaderControl
        Inherits WebControl

        Public Property Model As InternetTicketingViewModel

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            ' Without a model or a navigation menu, the header renders nothing.
            If Model Is Nothing OrElse Model.NavigationMenu Is Nothing Then Return
            Dim menu = Model.NavigationMenu
            writer.Write("<nav id=""" & ClientID & """ class=""navigation-menu""><ul>")
            For Each item In menu.Items
                ' An item is marked selected when its Option equals the menu's SelectedNavItem.
                writer.Write(String.Format("<li{0}><a href=""{1}"">{2}</a></li>", If(item.Option = menu.SelectedNavItem, " class=""selected""", ""),
                                           HttpUtility.HtmlAttributeEncode(item.Url), HttpUtility.HtmlEncode(item.Text)))
            Next
            writer.Write("</ul><ul class=""site-groups"">")
            ' A Nothing SiteGroups gives no items. Only the keys are shown, and the dictionary's
            ' values are not used.
            For Each name In If(menu.SiteGroups, New Dictionary(Of String, String)).Keys
                writer.Write(String.Format("<li{0}>{1}</li>", If(name = menu.SelectedSiteGroup, " class=""selected""", ""), HttpUtility.HtmlEncode(name)))
            Next
            writer.Write("</ul></nav>")
        End Sub
    End Class

    ''' <summary>The master page's footer: the visitor's site group and its cinemas.</summary>
    Public Class FooterControl
        Inherits WebControl

        Public Property Model As InternetTicketingViewModel

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            ' The footer is written only when the model, its footer and the site group name are
            ' all present.
            If Model Is Nothing OrElse Model.Footer Is Nothing OrElse Model.Footer.SiteGroupName Is Nothing Then Return
            writer.Write("<footer id=""" & ClientID & """><h2>" & HttpUtility.HtmlEncode(Model.Footer.SiteGroupName) & "</h2><ul>")
            For Each cinema In Model.Footer.Cinemas
                ' Cinema names are translated into the primary language unless the model says the
                ' alternate language is in use.
                writer.Write("<li>" & HttpUtility.HtmlEncode(cinema.Name.GetTranslation(Not Model.IsAltLang)) & "</li>")
            Next
            writer.Write("</ul></footer>")
        End Sub
    End Class

End Namespace
