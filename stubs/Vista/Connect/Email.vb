' Stand-in for the maker's Vista.Connect.Email library (not available here): only the types and members this site uses.
' The booking confirmation e-mail is the site's Confirmation template (Templates/Email/Confirmation/Lang1|Lang2/
' visTemplate.html) with the booking's values in its tokens, sent through the site's mail settings. A gift-store
' order's confirmation is the site's own e-mail, which the site hands over.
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
    ''' Sends a gift-store order's confirmation to its customer with the site's own gift-store
    ''' confirmation e-mail, which the site hands over as a GiftStoreConfirmationEmailSender.
    ''' </summary>
    Public Class OrderEmailService
        Implements IOrderEmailService

        Private ReadOnly _sendGiftStoreConfirmationEmail As Payments.Web.GiftStoreConfirmationEmailSender

        Public Sub New(sendGiftStoreConfirmationEmail As Payments.Web.GiftStoreConfirmationEmailSender)
            _sendGiftStoreConfirmationEmail = sendGiftStoreConfirmationEmail
        End Sub

        Public Sub SendConfirmationEmail(order As Order, isResend As Boolean) Implements IOrderEmailService.SendConfirmationEmail
            GiftStoreConfirmation.Send(_sendGiftStoreConfirmationEmail, StandIn.FindRecord(order), Web.Language.LanguageManager.GetText("visShopConfirmation", "txtEmail_Subject"),
                                       Not Web.Language.LanguageManager.UseAltLang)
        End Sub
    End Class

    ''' <summary>
    ''' A gift-store order's confirmation through the site's callback, with the e-mail settings and
    ''' the order's confirmation fields: customer, booking number, delivery method and fee, the
    ''' address its posted items go to, a row per item (Item_strItemDescription/Alt, OrderIH_intQty,
    ''' OrderIH_intPriceInCents) and the total. The callback takes the site's own types for the
    ''' settings and the fields, which this library cannot name; they are made by name from the
    ''' callback's assembly.
    ''' </summary>
    Friend Module GiftStoreConfirmation
        Public Function Send(callback As Payments.Web.GiftStoreConfirmationEmailSender, record As StandIn.OrderRecord, subject As String, isPrimary As Boolean) As EmailResult
            Dim siteObject = Function(typeName As String) Activator.CreateInstance(callback.Method.Module.Assembly.GetTypes().First(Function(t) t.Name = typeName))
            Dim settings As Object = siteObject("EmailSettings")
            settings.ToAddress = record.CustomerEmail
            settings.FromAddress = ConfigurationManager.AppSettings("EmailFromAddress")
            settings.Name = ConfigurationManager.AppSettings("EmailDisplayName")
            settings.Subject = subject
            Dim items As New DataSet
            Dim rows = items.Tables.Add("Table")
            rows.Columns.Add("Item_strItemDescription")
            rows.Columns.Add("Item_strItemDescriptionAlt")
            rows.Columns.Add("OrderIH_intQty", GetType(Integer))
            rows.Columns.Add("OrderIH_intPriceInCents", GetType(Integer))
            For Each item In record.GiftStoreConcessions
                rows.Rows.Add(item.Description, item.DescriptionAlt, item.Quantity, item.PriceInCents)
            Next
            Dim posted = record.Deliveries.FirstOrDefault(Function(d) record.GiftStoreConcessions.Any(Function(c) c.DeliveryCode = d.Code AndAlso Not c.IsElectronic))
            Dim method = StandIn.CinemaServer.Current.DeliveryMethods.FirstOrDefault(Function(m) m.Code = record.DeliveryMethodCode)
            Dim fields As Object = siteObject("GiftStoreConfirmationFields")
            fields.CustomerName = record.CustomerName
            fields.OrderNumber = record.BookingNumber.Value
            fields.BookingNumber = record.BookingNumber.Value
            fields.BillingPhone = record.CustomerPhone
            fields.Delivery = If(method Is Nothing, "", If(isPrimary, method.Description, method.DescriptionAlt))
            Dim cinema = StandIn.CinemaServer.Current.FindCinema(record.CinemaId)
            fields.Cinema = If(isPrimary, cinema.Name, cinema.NameAlt)
            fields.ShippingAddress = If(posted Is Nothing, "", String.Join("<br />", {posted.Name, posted.Address1, posted.Address2, posted.Postcode & " " & posted.Town, posted.Country}.
                Where(Function(line) Not String.IsNullOrWhiteSpace(line)).Select(AddressOf HttpUtility.HtmlEncode)))
            fields.Items = items
            fields.Freight = record.FreightInCents
            fields.Total = StandIn.OrderTotalInCents(record)
            Return callback(settings, fields, If(isPrimary, "1", "2"))
        End Function
    End Module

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
