Imports Vista.Connect
Imports Vista.Connect.Services
Imports Vista.Web
Imports Ninject

''' <summary>
''' Draws a booking's print-at-home tickets from its print stream with the site's PrintAtHome
''' template, in the way visUtilities.pdfCreatePrintAtHome lays them out.
''' </summary>
Public Class PrintAtHomePdfGenerator
    Private ReadOnly _logger As ILogger

    Public Sub New(logger As ILogger)
        _logger = logger
    End Sub

    ''' <summary>
    ''' The document, not yet drawn, with the template of the user's language (templates and images
    ''' under imageRootPath); Nothing, with the reason logged, when there is no print stream or the
    ''' template cannot be drawn.
    ''' </summary>
    Public Function CreatePdf(imageRootPath As String, languageContext As UserLanguageContext, printStream As PrintStream) As ceTe.DynamicPDF.Document
        If printStream Is Nothing OrElse String.IsNullOrEmpty(printStream.Text) Then
            _logger.LogMessage("PrintAtHomePdfGenerator: there is no print stream to draw.")
            Return Nothing
        End If
        Dim isPrimary = languageContext.UserLanguageTag = DependencyModule.Kernel.Get(Of IConfigurationService)().PrimaryDataLanguage
        Dim extraPrintDetails As Hashtable = Nothing
        Dim outcome As String = ""
        Dim success As Boolean
        Dim document = visUtilities.pdfCreatePrintAtHome(imageRootPath, If(isPrimary, 1, 2), "", extraPrintDetails, outcome, success, False, printStream.Text)
        If Not success Then _logger.LogMessage("PrintAtHomePdfGenerator: " & outcome)
        Return If(success, document, Nothing)
    End Function
End Class
