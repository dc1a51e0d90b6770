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

    Public Class OrderEmailService
        Implements IOrderEmailService

        Public Sub SendConfirmationEmail(order As Order, isResend As Boolean) Implements IOrderEmailService.SendConfirmationEmail
            Throw New NotImplementedException("Gift store: visShop.aspx and the AssignGiftDialog control")
        End Sub
    End Class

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
                Dim body = values.Aggregate(template, Function(text, value) text.Replace(value.Key, value.Value))
                Dim subject = String.Format(Vista.Web.Language.LanguageManager.GetText("visConfirmation", "txtEmail_Subject"), _order.BookingNumber)
                Using message As New MailMessage(New MailAddress(ConfigurationManager.AppSettings("EmailFromAddress"), ConfigurationManager.AppSettings("EmailDisplayName")), New MailAddress(_order.CustomerEmail))
                    message.Subject = subject
                    message.Body = body
                    message.IsBodyHtml = True
                    message.BodyEncoding = Text.Encoding.UTF8
                    NewSmtpClient().Send(message)
                End Using
                Return True
            Catch ex As Exception
                StandIn.CinemaServer.Current.LogError(-1, ex.Message, "ConfirmationEmail", "", "Exception")
                Return False
            End Try
        End Function

        ''' <summary>A client for the site's mail settings, whose pickup folder is relative to the site's folder.</summary>
        Friend Shared Function NewSmtpClient() As SmtpClient
            Dim client As New SmtpClient()
            Dim settings = DirectCast(ConfigurationManager.GetSection("system.net/mailSettings/smtp"), Net.Configuration.SmtpSection)
            If settings IsNot Nothing AndAlso settings.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory Then
                client.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                client.PickupDirectoryLocation = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, settings.SpecifiedPickupDirectory.PickupDirectoryLocation)
                Directory.CreateDirectory(client.PickupDirectoryLocation)
            End If
            Return client
        End Function
    End Class

End Namespace
