' Stand-in for the maker's Vista.Connect.Email library (not available here): only the types and members this site uses.
' The booking confirmation e-mail is the site's Confirmation template (Templates/Email/Confirmation/Lang1|Lang2/
' visTemplate.html) with the booking's values in its tokens, sent through the site's mail settings.
Imports System.Net.Mail
Imports Vista.Connect.Configuration
Imports Vista.Connect.Configuration.Cinema
Imports Vista.Connect.Configuration.Ticketing
Imports Vista.Connect.Repositories
Imports Vista.Connect.Services
Imports Vista.Connect.TranslationLoaders

Namespace Connect.Email

    Public Interface IOrderEmailService
        Sub SendConfirmationEmail(order As Order, isResend As Boolean)
    End Interface

    ''' <summary>
    ''' Sends a gift-store order's confirmation to its customer: the site's GiftStoreConfirmation templates
    ''' (Main, an Item row per item and, for posted items, the Standard delivery information) with the
    ''' order's values; a gift's row names its recipient and message.
    ''' </summary>
    Public Class OrderEmailService
        Implements IOrderEmailService

        Private ReadOnly _formattingService As IFormattingService

        Public Sub New(formattingService As IFormattingService)
            _formattingService = formattingService
        End Sub

        Public Sub SendConfirmationEmail(order As Order, isResend As Boolean) Implements IOrderEmailService.SendConfirmationEmail
            Dim record = StandIn.FindRecord(order)
            Dim isPrimary = Not Web.Language.LanguageManager.UseAltLang
            Dim template = Function(part As String) File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates", "Email", "GiftStoreConfirmation", part, If(isPrimary, "Lang1", "Lang2"), "visTemplate.html"))
            Dim money = Function(cents As Long) _formattingService.FormatCurrency(cents, True, Nothing, True)
            Dim itemTemplate = template("Item")
            Dim items As New Text.StringBuilder()
            For Each item In record.GiftStoreConcessions
                Dim delivery = record.Deliveries.First(Function(d) d.Code = item.DeliveryCode)
                Dim description = HttpUtility.HtmlEncode(If(isPrimary, item.Description, item.DescriptionAlt) & If(item.IsGift, String.Format(" - {0} {1} <{2}>, {3}: {4}",
                    Web.Language.LanguageManager.GetText("Cart", "GiftFor"), delivery.Name, delivery.Email, delivery.SenderName, delivery.GiftMessage), ""))
                items.Append(Mailer.Fill(itemTemplate, New Dictionary(Of String, String) From {{"<ITEM_DESCRIPTION>", description}, {"<ITEM_QUANTITY>", CStr(item.Quantity)},
                    {"<ITEM_PRICE>", money(item.PriceInCents)}, {"<ITEM_SUBTOTAL>", money(CLng(item.Quantity) * item.PriceInCents)}}))
            Next
            Dim posted = record.Deliveries.FirstOrDefault(Function(d) record.GiftStoreConcessions.Any(Function(c) c.DeliveryCode = d.Code AndAlso Not c.IsElectronic))
            Dim method = StandIn.CinemaServer.Current.DeliveryMethods.FirstOrDefault(Function(m) m.Code = record.DeliveryMethodCode)
            Dim body = Mailer.Fill(template("Main"), New Dictionary(Of String, String) From {
                {"<ORDER_NAME>", HttpUtility.HtmlEncode(record.CustomerName)}, {"<BOOKING_NUMBER>", CStr(record.BookingNumber)}, {"<ORDER_ITEMS>", items.ToString()},
                {"<ORDER_DELIVERY>", If(method Is Nothing, "", If(isPrimary, method.Description, method.DescriptionAlt))}, {"<ORDER_FREIGHT>", money(record.FreightInCents)},
                {"<ORDER_DELIVERY_INFORMATION>", If(posted Is Nothing, "", Mailer.Fill(template(Path.Combine("DeliveryInfo", "Standard")), New Dictionary(Of String, String) From {{"<ORDER_SHIPPING>",
                    String.Join("<br />", {posted.Name, posted.Address1, posted.Address2, posted.Postcode & " " & posted.Town, posted.Country}.Where(Function(line) Not String.IsNullOrWhiteSpace(line)).Select(AddressOf HttpUtility.HtmlEncode))}}))},
                {"<ORDER_TOTAL>", money(StandIn.OrderTotalInCents(record))}})
            Mailer.Send(record.CustomerEmail, Web.Language.LanguageManager.GetText("visShopConfirmation", "txtEmail_Subject"), body)
        End Sub
    End Class

    ''' <summary>Sends the site's e-mails through its mail settings (a pickup folder here).</summary>
    Friend Module Mailer
        ''' <summary>The template with each of its tokens replaced by its value.</summary>
        Public Function Fill(template As String, values As Dictionary(Of String, String)) As String
            Return values.Aggregate(template, Function(text, value) text.Replace(value.Key, value.Value))
        End Function

        Public Sub Send(toAddress As String, subject As String, body As String, Optional isHtml As Boolean = True)
            Using message As New MailMessage(New MailAddress(ConfigurationManager.AppSettings("EmailFromAddress"), ConfigurationManager.AppSettings("EmailDisplayName")), New MailAddress(toAddress))
                message.Subject = subject
                message.Body = body
                message.IsBodyHtml = isHtml
                message.BodyEncoding = Text.Encoding.UTF8
                Dim client As New SmtpClient()
                Dim settings = DirectCast(ConfigurationManager.GetSection("system.net/mailSettings/smtp"), Net.Configuration.SmtpSection)
                If settings IsNot Nothing AndAlso settings.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory Then
                    client.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                    client.PickupDirectoryLocation = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, settings.SpecifiedPickupDirectory.PickupDirectoryLocation)
                    Directory.CreateDirectory(client.PickupDirectoryLocation)
                End If
                client.Send(message)
            End Using
        End Sub
    End Module

    Public Class ConfirmationEmail
        Private ReadOnly _order As Order
        Private ReadOnly _formattingService As IFormattingService
        Private ReadOnly _isPrimaryLanguage As Boolean

        Public Sub New(order As Order, cinemaService As ICinemaService, configurationService As IConfigurationService, passManagementService As PassManagement.Service,
                       passGenerationService As PassGenerationService, formattingService As IFormattingService, logger As Vista.Web.ILogger, attributeService As IAttributeService,
                       sessionRepository As ISessionRepository, clientApplicationIdentifiers As IClientApplicationIdentifiers, cinemaDisplaySettings As ICinemaDisplaySettings,
                       orderTranslationsLoader As IEntityTranslationsLoader(Of Order), cinemaTranslationsLoader As IEntityTranslationsLoader(Of Cinema),
                       attributeTranslationsLoader As IEntityTranslationsLoader(Of Attribute), orderTicketService As IOrderTicketService, userLanguageService As IUserLanguageService,
                       orderPrintStreamRepository As IOrderPrintStreamRepository, cinemaOperatorRepository As ICinemaOperatorRepository, printAtHomeSettings As IPrintAtHomeSettings,
                       appId As String, connectionString As String)
            Me.New(order, formattingService, userLanguageService.IsPrimaryLang())
        End Sub

        Friend Sub New(order As Order, formattingService As IFormattingService, isPrimaryLanguage As Boolean)
            _order = order
            _formattingService = formattingService
            _isPrimaryLanguage = isPrimaryLanguage
        End Sub

        ''' <summary>Sends the e-mail to the order's customer; False when it could not be sent.</summary>
        Public Function SendConfirmationEmail(attachments As Object, copyAddress As Object, isResend As Boolean, sendPrintReceiptAsPdf As Boolean, ticketFeeDisplayMode As ETicketFeeDisplayMode) As Boolean
            Try
                Dim template = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Templates", "Email", "Confirmation", If(_isPrimaryLanguage, "Lang1", "Lang2"), "visTemplate.html"))
                Dim orderSession = _order.Sessions.First()
                Dim money = Function(cents As Long) _formattingService.FormatCurrency(cents, True, Nothing, True)
                Dim tickets = String.Join("<br />", orderSession.Tickets.GroupBy(Function(t) t.GetDisplayDescription().GetTranslation(_isPrimaryLanguage)).
                    Select(Function(g) String.Format("{0} x {1} {2} {3}", g.Count(), HttpUtility.HtmlEncode(g.Key), money(g.Sum(Function(t) CLng(t.PriceEachInCents))), String.Join(", ", g.SelectMany(Function(t) t.Seats)))))
                Dim concessions = String.Join("<br />", _order.AllConcessions.Select(Function(c) String.Format("{0} x {1} {2}", c.Quantity, HttpUtility.HtmlEncode(c.GetDisplayDescription().GetTranslation(_isPrimaryLanguage)), money(CLng(c.Quantity) * c.PriceInCents))))
                Dim cinema = StandIn.CinemaServer.Current.FindCinema(_order.CinemaId)
                Dim values As New Dictionary(Of String, String) From {
                    {"<MBR_FNAME>", HttpUtility.HtmlEncode(_order.CustomerName)}, {"<MBR_EMAIL>", HttpUtility.HtmlEncode(_order.CustomerEmail)},
                    {"<SESS_CINEMA>", HttpUtility.HtmlEncode(If(_isPrimaryLanguage, cinema.Name, cinema.NameAlt))},
                    {"<SESS_MOVIE>", HttpUtility.HtmlEncode(orderSession.Session.FilmTitle.GetTranslation(_isPrimaryLanguage))},
                    {"<SESS_DATE>", _formattingService.FormatDate(orderSession.Session.Showtime)}, {"<SESS_TIME>", _formattingService.FormatTime(orderSession.Session.Showtime)},
                    {"<SESS_BOOKING>", CStr(_order.BookingNumber)}, {"<SESS_TICKETDETAIL>", tickets}, {"<SESS_CONCDETAIL>", concessions}, {"<SESS_TOTAL>", money(_order.TotalPrice)},
                    {"<EML_DISPLAY_NAME>", HttpUtility.HtmlEncode(ConfigurationManager.AppSettings("EmailDisplayName"))}}
                Dim body = Mailer.Fill(template, values)
                Dim subject = String.Format(Vista.Web.Language.LanguageManager.GetText("visConfirmation", "txtEmail_Subject"), _order.BookingNumber)
                Mailer.Send(_order.CustomerEmail, subject, body)
                Return True
            Catch ex As Exception
                StandIn.CinemaServer.Current.LogError(-1, ex.Message, "ConfirmationEmail", "", "Exception")
                Return False
            End Try
        End Function
    End Class

End Namespace
