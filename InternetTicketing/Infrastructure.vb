Imports System.Web.Mvc
Imports Ninject
Imports Ninject.Activation
Imports Ninject.Modules
Imports Ninject.Web.Common
Imports InternetTicketing.Infrastructure.Mobile
Imports Vista.Connect.Configuration
Imports Vista.Web

Namespace Infrastructure

    Public Class SignInUserInterfaceService
    End Class

    ''' <summary>
    ''' The infrastructure's bindings: the site instance, and the web plugin that gives
    ''' InRequestScope bindings one instance per HTTP request.
    ''' </summary>
    Public Class InfrastructureDependencyModule
        Inherits NinjectModule

        Private ReadOnly _vistaWebInstance As VistaWebInstance

        Public Sub New(vistaWebInstance As VistaWebInstance)
            _vistaWebInstance = vistaWebInstance
        End Sub

        Public Overrides Sub Load()
            Kernel.Components.Add(Of INinjectHttpApplicationPlugin, HttpRequestScopePlugin)()
            Bind(Of VistaWebInstance)().ToConstant(_vistaWebInstance)
        End Sub
    End Class

    ''' <summary>
    ''' Scopes InRequestScope bindings to the current HTTP request.
    ''' </summary>
    Public Class HttpRequestScopePlugin
        Inherits Ninject.Components.NinjectComponent
        Implements INinjectHttpApplicationPlugin

        Public ReadOnly Property RequestScope As Object Implements INinjectHttpApplicationPlugin.RequestScope
            Get
                Return HttpContext.Current
            End Get
        End Property

        Public Sub Start() Implements INinjectHttpApplicationPlugin.Start
        End Sub

        Public Sub [Stop]() Implements INinjectHttpApplicationPlugin.Stop
        End Sub
    End Class

    ''' <summary>
    ''' Start-up of the common infrastructure.
    ''' </summary>
    Public Class CommonInfrastructureAppStart
        Private ReadOnly _logger As ILogger

        Public Sub New(logger As ILogger)
            _logger = logger
        End Sub

        ''' <summary>
        ''' The site's MVC views are Web Forms views, so MVC looks for no other kind.
        ''' </summary>
        Public Sub InitApp()
            ViewEngines.Engines.Clear()
            ViewEngines.Engines.Add(New WebFormViewEngine())
            _logger.LogMessage("Common infrastructure started")
        End Sub
    End Class

    ''' <summary>
    ''' The site's two data languages, for the language manager.
    ''' </summary>
    Public Class InternetTicketingLanguageSettings
        Implements ILanguageSettings

        Public Sub New(primaryDataLanguage As String, alternateDataLanguage As String, vistaWebInstance As VistaWebInstance)
            Me.PrimaryDataLanguage = primaryDataLanguage
            Me.AlternateDataLanguage = alternateDataLanguage
            Me.VistaWebInstance = vistaWebInstance
        End Sub

        Public ReadOnly Property PrimaryDataLanguage As String
        Public ReadOnly Property AlternateDataLanguage As String
        Public ReadOnly Property VistaWebInstance As VistaWebInstance
    End Class

    ''' <summary>
    ''' Lets MVC create controllers and services from the Ninject kernel.
    ''' </summary>
    Public Class NinjectDependencyResolver
        Implements IDependencyResolver

        Private ReadOnly _kernel As IKernel

        Public Sub New(kernel As IKernel)
            _kernel = kernel
        End Sub

        Public Function GetService(serviceType As Type) As Object Implements IDependencyResolver.GetService
            Return _kernel.TryGet(serviceType)
        End Function

        Public Function GetServices(serviceType As Type) As IEnumerable(Of Object) Implements IDependencyResolver.GetServices
            Return _kernel.GetAll(serviceType)
        End Function
    End Class

    ''' <summary>
    ''' The steps of the ticketing process shown at the top of its pages.
    ''' </summary>
    Public Class Breadcrumb

        Public Class Options
            Public Property UseAltLang As Boolean
            Public Property HideConcessions As Boolean
            Public Property HideSeating As Boolean
            Public Property SeatFirst As Boolean
        End Class
    End Class

End Namespace
