Imports System.Web.Mvc
Imports Ninject
Imports Ninject.Activation
Imports Ninject.Modules
Imports Ninject.Web.Common
Imports InternetTicketing.Infrastructure.Mobile
Imports Vista.Connect.Configuration
Imports Vista.Web

Namespace Infrastructure

    ''' <summary>
    ''' What the sign-in widgets offer a visitor who is not a member yet.
    ''' </summary>
    Public Class SignInUserInterfaceService
        Private ReadOnly _browsingPages As Routing.Configuration.IBrowsingPagesPathConfiguration

        Public Sub New(browsingPages As Routing.Configuration.IBrowsingPagesPathConfiguration)
            _browsingPages = browsingPages
        End Sub

        Public Function GetSignUpOptions() As SignUpOptions
            Return New SignUpOptions With {.DefaultSignUpUrl = _browsingPages.LoyaltySignUpUrl}
        End Function
    End Class

    Public Class SignUpOptions
        Public Property DefaultSignUpUrl As String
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
            Bind(Of IConnectSeatingSettings)().To(Of ConnectSeatingSettings)()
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
    ''' The steps of the ticketing process shown at the top of its pages, and which of them a
    ''' visitor may go to.
    ''' </summary>
    Public Class Breadcrumb

        ''' <summary>
        ''' The pages use several names for the same step.
        ''' </summary>
        Public Enum [Step]
            Tickets = 1
            SelectTickets = 1
            Seating = 2
            Seats = 2
            SelectSeats = 2
            Concessions = 3
            SelectConcessions = 3
            Confirm = 4
            Confirmation = 5
        End Enum

        Public Class Options
            Public Property UseAltLang As Boolean
            Public Property HideConcessions As Boolean
            Public Property HideSeating As Boolean
            Public Property DisableSeating As Boolean
            Public Property SeatFirst As Boolean
            Public Property SeatingMandatory As Boolean
            Public Property DisableForwardNavigation As Boolean
        End Class

        Public Sub New(currentStep As [Step], options As Options)
            Me.CurrentStep = currentStep
            StepOptions = options
        End Sub

        Public ReadOnly Property CurrentStep As [Step]
        Public ReadOnly Property StepOptions As Options

        ''' <summary>
        ''' The steps shown, in order: seats come first when seat-first ordering is on.
        ''' </summary>
        Public Function GetSteps() As IEnumerable(Of [Step])
            Dim steps As New List(Of [Step]) From {[Step].Tickets, [Step].Seating, [Step].Concessions, [Step].Confirm}
            If StepOptions.SeatFirst Then steps.Reverse(0, 2)
            If StepOptions.HideSeating Then steps.Remove([Step].Seating)
            If StepOptions.HideConcessions Then steps.Remove([Step].Concessions)
            Return steps
        End Function

        ''' <summary>
        ''' A visitor may go back to any earlier step, and forward unless forward navigation is off
        ''' (or, for seats, seating is disabled).
        ''' </summary>
        Public Function IsNavigable(target As [Step]) As Boolean
            If target = CurrentStep Then Return False
            If target = [Step].Seating AndAlso StepOptions.DisableSeating Then Return False
            Dim steps = GetSteps().ToList()
            Return steps.IndexOf(target) < steps.IndexOf(CurrentStep) OrElse Not StepOptions.DisableForwardNavigation
        End Function
    End Class

End Namespace
