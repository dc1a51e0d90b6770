' Streams the current user session's print-at-home tickets to the browser as a PDF. Services come
' from the Ninject kernel when the page object is created. Page_Load gets the session's print
' stream, hands it to PrintAtHomePdfGenerator with the user's language context and draws the
' resulting document to the response. When no document is produced or an exception occurs, the
' error is passed to ClientErrorMgr and the Finally block redirects to visError.aspx with
' AltMessage=CreatePDF.
Imports System.Configuration
Imports Vista.Connect
Imports Vista.Connect.Services
Imports Vista.Connect.Repositories
Imports Vista.Connect.Configuration
Imports Vista.Connect.WebClient
Imports Vista.Connect.WebClient.DataServices
Imports Vista.Web
Imports ceTe.DynamicPDF
Imports Ninject

Public Class visPrintAtHome
    Inherits System.Web.UI.Page

    Dim className As String = "visPrintAtHome"
    ''' <summary>
    ''' Set in Page_Init from the application's database id and passed to every ClientErrorMgr call
    ''' on this page.
    ''' </summary>
    Dim mstrConfigUtilAppID As String
    ''' <summary>
    ''' Set by both failure paths in Page_Load; the Finally block reads it to decide whether to
    ''' redirect.
    ''' </summary>
    Private mblnUnexpectedErr As Boolean = False

    ''' <summary>
    ''' Resolved from DependencyModule.Kernel in field initializers, so all four services exist
    ''' before Page_Init runs.
    ''' </summary>
    Private ReadOnly _userLanguageService As IUserLanguageService = DependencyModule.Kernel.Get(Of IUserLanguageService)
    Private ReadOnly _orderPrintStreamRepository As IOrderPrintStreamRepository = DependencyModule.Kernel.Get(Of IOrderPrintStreamRepository)
    Private ReadOnly _printAtHomeSettings As IPrintAtHomeSettings = DependencyModule.Kernel.Get(Of IPrintAtHomeSettings)
    Private ReadOnly _logger As Vista.Web.ILogger = DependencyModule.Kernel.Get(Of Vista.Web.ILogger)

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(sender As System.Object, e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()

        'get appid for configutils 
        mstrConfigUtilAppID = InternetTicketing.Domain.InternetTicketingApplication.DatabaseAppId

    End Sub

    ''' <summary>
    ''' Gets the user's current language
    ''' </summary>
    ''' <returns>1 = Primary Language, 2 = Secondary Language</returns>
    Public ReadOnly Property CurrentLang() As Integer
        Get
            Return If(_userLanguageService.IsPrimaryLang(), 1, 2)
        End Get
    End Property

    ''' <summary>
    ''' Streams the PrintAtHome ticket to the browser
    ''' </summary>
    Private Sub Page_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim blnValidated As Boolean
        Dim strError As String
        Dim strImageRootPath As String
        Dim blnPreview As Boolean

        Try
            ' The page's physical folder plus a trailing backslash, given to the PDF generator as
            ' the root for image paths.
            strImageRootPath = MapPath("") + "\"

            blnValidated = False

            If UCase(Nz(Request.Item("visPreview"), "")) = "Y" AndAlso _
                    UCase(Nz(ConfigurationManager.AppSettings("AllowTemplatePreview"), "")) = "Y" Then
                blnPreview = True
            Else
                blnPreview = False
            End If

            ' The print stream is looked up by the user session id, so only this session's order
            ' is printed.
            Dim sessionId As String = GetUserSessionID(Context)

            ' PaH may soon depend on the language of the individual ticket
            Dim includeVouchers As Boolean = _printAtHomeSettings.BookingPrintFormat = PrintFormat.SinglePdf
            ' Vouchers are included in the stream only when the booking print format is SinglePdf.
            Dim printStreamData As PrintStream = _orderPrintStreamRepository.GetTicketVoucherPrintStreamForUserSessionId(sessionId, includeVouchers)

            Dim pdfGenerator As New PrintAtHomePdfGenerator(_logger)
            Dim objDocument As Document = pdfGenerator.CreatePdf(strImageRootPath, _userLanguageService.GetUserLanguageContext, printStreamData)

            ' A Nothing document counts as failure; an exception skips this line and is handled by
            ' the Catch block instead.
            blnValidated = objDocument IsNot Nothing

            If blnValidated Then
                objDocument.DrawToWeb()
            Else
                strError = "No PDF document was created for the current session."
                ClientErrorMgr(-1, strError, className & " - Page_Load", mstrConfigUtilAppID)
                mblnUnexpectedErr = True
            End If

        Catch objException As Exception
            ' Only the exception message is passed to ClientErrorMgr, with -1 as the first
            ' argument and "visPrintAtHome - Page_Load" as the source.
            ClientErrorMgr(-1, objException.Message.ToString, className & " - Page_Load", mstrConfigUtilAppID)
            mblnUnexpectedErr = True
        Finally
            ' Finally runs after both the null-document branch and the Catch block, so both
            ' failures end in the same redirect.
            If mblnUnexpectedErr Then
                If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
                    Response.Redirect("visError.aspx?AltMessage=" + "CreatePDF")
                Else
                    Response.Redirect("visError.aspx?visLang=" + CStr(CurrentLang) + "&AltMessage=" + "CreatePDF")
                End If
            End If
        End Try
    End Sub
End Class
