' Sets up and runs the ticketing web application's lifecycle. At start it reads connection
' settings, registers MVC areas and routes, and builds the Ninject kernel. It then uses that
' kernel to run infrastructure and domain startup, bind the page path settings and set up
' languages. The order in Application_Start matters, because every step after
' SetDependencyResolver resolves services from DependencyModule.Kernel. For each request it sets
' the language flag before the handler runs, installs the authenticated principal, disposes the
' data engine at the end, and logs errors with an optional redirect to a friendly error page.
Imports Vista.Connect
Imports Vista.Connect.Services
Imports Vista.Web
Imports Vista.Web.Language
Imports Vista.ServiceLocation
Imports InternetTicketing.Infrastructure
Imports InternetTicketing.Infrastructure.Security
Imports InternetTicketing.Domain
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Routing
Imports System.Web.UI
Imports System.Web.Security
Imports System.Security.Principal
Imports InternetTicketing.Infrastructure.Mobile
Imports InternetTicketing.Infrastructure.Routing.Configuration
Imports InternetTicketing.Infrastructure.Routing
Imports Ninject

Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Failures while loading the connection string or debug flag are swallowed, so startup
        ' goes on even when these settings cannot be read.
        Try
            visUtilities.SetConnectString()
            visUtilities.SetDebugLogFlag()
        Catch
            'ignore errors
        End Try

        ' Code that runs when the application is started
        System.Web.Mvc.AreaRegistration.RegisterAllAreas()

        RegisterRoutes(RouteTable.Routes)

        ' Builds the kernel that every later step in this method resolves from, so it must stay
        ' ahead of them.
        SetDependencyResolver()

        ' Run application startup 
        Dim logger As ILogger = DependencyModule.Kernel.Get(Of ILogger)()
        Dim appStart As CommonInfrastructureAppStart = DependencyModule.Kernel.Get(Of CommonInfrastructureAppStart)()
        appStart.InitApp()

        AutoMapper.Mapper.AddProfile(Of Vista.Connect.WSVistaWebClient.ServiceProxy.ConnectApiMapperProfile)()
        ' AutoMapper throws here if any mapping leaves destination members unmapped, which stops
        ' application start instead of failing later at request time.
        AutoMapper.Mapper.AssertConfigurationIsValid()

        ' Binds the page path configurations into the kernel. It must run after the kernel exists
        ' and before the domain startup below.
        RegisterSiteUrls()

        ' Run Domain Layer startup (depends on Common startup)
        Dim appTicketingStart As InternetTicketingAppStartup = DependencyModule.Kernel.Get(Of InternetTicketingAppStartup)()
        appTicketingStart.RegisterSiteUrls()

        Dim connectConfigurationService As IConfigurationService = DependencyModule.Kernel.Get(Of IConfigurationService)()

        Dim vistaWebInstance = DependencyModule.Kernel.Get(Of VistaWebInstance)()
        ' Languages are set up from the primary and alternate data languages of the Connect
        ' configuration service, together with the current instance.
        LanguageManager.Initialize(New InternetTicketingLanguageSettings(connectConfigurationService.PrimaryDataLanguage, connectConfigurationService.AlternateDataLanguage, vistaWebInstance))
        logger.LogMessage("Ticketing site starting")
    End Sub

    Protected Sub Application_PreRequestHandlerExecute(sender As Object, e As EventArgs)

        Dim userLanguageService As IUserLanguageService = DependencyModule.Kernel.Get(Of IUserLanguageService)()
        ' Set before each handler runs, so the pages and controls in this request use the current
        ' user's language choice.
        LanguageManager.UseAltLang = userLanguageService.IsAltLang()

    End Sub


    ''' <summary>
    ''' Register routes used for MVC controllers.
    ''' </summary>
    Public Shared Sub RegisterRoutes(ByVal routes As RouteCollection)
        ' A request to "Api/Order/Add/" reaches the OrderApi controller's Add action; no default
        ' action is given, so the action segment is required.
        routes.MapRoute("OrderAPI", "Api/Order/{action}/", New With {.controller = "OrderApi"})
        routes.MapRoute("LoyaltyRewardShopApi", "Api/LoyaltyRewardShop/{action}/", New With {.controller = "LoyaltyRewardShopApi"})
        routes.MapRoute("CreditCardHash", "CreditCardHash/{action}/", New With {.controller = "CreditCardHash"})
    End Sub

    ''' <summary>
    ''' Reads the "browsingPaths" and "ticketingPaths" configuration sections. When a section is
    ''' absent, GetSection returns Nothing and that configuration falls back to a
    ''' DefaultPageBuilder.
    ''' </summary>
    Private Sub RegisterSiteUrls()
        Dim browsePage = CType(System.Configuration.ConfigurationManager.GetSection("browsingPaths"), PagesConfigurationSection)
        Dim browsingPagesConfiguration As BrowsingPagesConfiguration

        If browsePage IsNot Nothing Then
            browsingPagesConfiguration = New BrowsingPagesConfiguration(browsePage)
        Else
            browsingPagesConfiguration = New BrowsingPagesConfiguration(New DefaultPageBuilder())
        End If

        Dim ticketingPage = CType(System.Configuration.ConfigurationManager.GetSection("ticketingPaths"), PagesConfigurationSection)
        Dim ticketingPagesConfiguration As TicketingPagesConfiguration
        If ticketingPage IsNot Nothing Then
            ticketingPagesConfiguration = New TicketingPagesConfiguration(ticketingPage)
        Else
            ticketingPagesConfiguration = New TicketingPagesConfiguration(New DefaultPageBuilder)
        End If

        ' ToConstant makes every resolution of these interfaces return this same instance for the
        ' life of the application.
        DependencyModule.Kernel.Bind(Of IBrowsingPagesPathConfiguration)().ToConstant(Of BrowsingPagesConfiguration)(browsingPagesConfiguration)
        DependencyModule.Kernel.Bind(Of ITicketingPagesPathConfiguration)().ToConstant(Of TicketingPagesConfiguration)(ticketingPagesConfiguration)

    End Sub
    Private Shared Sub SetDependencyResolver()
        Dim cacheSettings = New CacheSettings
        ' The instance is chosen from the application's virtual path. Its ini settings supply the
        ' web service URL passed to the dependency module.
        Dim vistaWebInstance = New WebConfigVistaWebInstanceProvider().GetCurrentInstance(System.Web.Hosting.HostingEnvironment.ApplicationVirtualPath)
        Dim iniSettings As InternetTicketing.Domain.Configuration.IIniSettings = New InternetTicketing.Domain.Configuration.TicketingIniSettings(vistaWebInstance)
        Dim wsVistaWebClientUrl = iniSettings.WebServiceWebClientUrl
        Dim dependencyModules As Ninject.Modules.INinjectModule() = {New InternetTicketing.Infrastructure.InfrastructureDependencyModule(vistaWebInstance),
                                                             New InternetTicketing.Domain.InternetTicketingDomainDependencyModule,
                                                             New InternetTicketingDependencyModule(vistaWebInstance, wsVistaWebClientUrl, cacheSettings)}
        Dim kernel = New StandardKernel(dependencyModules)
        ' One kernel backs DependencyModule.Kernel, MVC's DependencyResolver and the service
        ' locator, so all three hand out services from the same bindings.
        DependencyModule.Kernel = kernel
        DependencyResolver.SetResolver(New NinjectDependencyResolver(kernel))
        ServiceLocator.SetLocationProvider(New NinjectServiceLocatorProvider(kernel))

        Dim userSessionService As IUserSessionService = DependencyModule.Kernel.Get(Of IUserSessionService)()
        ' Clears the user session id once the kernel is ready; Session_Start does the same for
        ' each new session.
        userSessionService.SetUserSessionId(Nothing)

    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Code that runs when a new session is started

        Dim userSessionService As IUserSessionService = DependencyModule.Kernel.Get(Of IUserSessionService)()
        userSessionService.SetUserSessionId(Nothing)
    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Code that runs at the beginning of each request
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Code that runs upon each request authentication 
    End Sub

    Sub Application_EndRequest(ByVal sender As Object, ByVal e As EventArgs)

        ' Runs after every request and disposes whatever data engine the kernel returns; a Nothing
        ' result is skipped.
        Dim dcEngine As Vista.Data.DCEngine = DependencyModule.Kernel.Get(Of Vista.Data.DCEngine)()
        If dcEngine IsNot Nothing Then
            dcEngine.Dispose()
        End If

    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)

        ' Resolved through MVC's DependencyResolver, which SetDependencyResolver pointed at the
        ' same kernel.
        Dim logger As ILogger = DependencyResolver.Current.GetService(Of ILogger)()
        logger.LogException(Server.GetLastError)
        Dim debugSettings As New InternetTicketing.Domain.Configuration.DebugSettings()
        ' The "visError" check prevents a loop: if the error page itself fails, the request is not
        ' sent back to it. When friendly errors are off, no redirect is made here.
        If debugSettings.DisplayFriendyErrors AndAlso Not Request.Url.AbsoluteUri.Contains("visError") Then
            HttpContext.Current.Response.Redirect("~/visError.aspx")
        End If

    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Code that runs when a session ends. 
        ' Note: The Session_End event is raised only when the sessionstate mode
        ' is set to InProc in the Web.config file. If session mode is set to StateServer 
        ' or SQLServer, the event is not raised.

    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Code that runs when the application ends
        Dim logger As ILogger = DependencyModule.Kernel.Get(Of ILogger)()
        logger.LogMessage("Ticketing site stopped")

    End Sub

    Public Sub Application_PostAuthenticateRequest()

        Dim formsAuthentication As IFormsAuthentication = DependencyModule.Kernel.Get(Of IFormsAuthentication)()
        Dim currentPrincipal As IInternetTicketingPrincipal = formsAuthentication.CreatePrincipal()

        ' The HTTP context and the current thread both get the principal built by the forms
        ' authentication service, so code reading either sees the same user.
        HttpContext.Current.User = currentPrincipal
        System.Threading.Thread.CurrentPrincipal = currentPrincipal
    End Sub

End Class
