Imports Ninject.Modules
Imports InternetTicketing.Infrastructure.Mobile
Imports InternetTicketing.Infrastructure.Routing
Imports InternetTicketing.Infrastructure.Routing.Configuration

Namespace Domain

    Public Interface ICacheSettings
        ReadOnly Property ConfigurationSettingsCacheTimeoutInMinutes As Integer
    End Interface

    ''' <summary>
    ''' How long cached settings are kept: appSetting ConfigurationSettingsCacheTimeoutInMinutes,
    ''' 15 minutes when it is missing.
    ''' </summary>
    Public Class CacheSettings
        Implements Global.Vista.Web.Caching.ICacheSettings, ICacheSettings

        Public ReadOnly Property ConfigurationSettingsCacheTimeoutInMinutes As Integer Implements ICacheSettings.ConfigurationSettingsCacheTimeoutInMinutes
            Get
                Dim minutes As Integer
                Return If(Integer.TryParse(ConfigurationManager.AppSettings("ConfigurationSettingsCacheTimeoutInMinutes"), minutes), minutes, 15)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Application-wide facts of the ticketing site.
    ''' </summary>
    Public Class InternetTicketingApplication

        ''' <summary>
        ''' The id the site uses with the order database: appSetting DatabaseAppId.
        ''' </summary>
        Public Shared ReadOnly DatabaseAppId As String = If(ConfigurationManager.AppSettings("DatabaseAppId"), "InternetTicketing")

        ''' <summary>
        ''' Whether the logs carry stack traces: appSetting TraceLog = "Y".
        ''' </summary>
        Public Shared ReadOnly TraceLog As Boolean = ConfigurationManager.AppSettings("TraceLog") = "Y"

        ''' <summary>
        ''' The instance's log file in the folder that appSetting LogFolder names (relative to the
        ''' site's folder), App_Data/Logs when it is missing.
        ''' </summary>
        Public Shared Function LogFileName(instance As VistaWebInstance) As String
            Dim folder = If(ConfigurationManager.AppSettings("LogFolder"), Path.Combine("App_Data", "Logs"))
            Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folder, "InternetTicketing-" & instance.Name & ".log"))
        End Function
    End Class

    ''' <summary>
    ''' The domain's bindings that the site's own module leaves out.
    ''' </summary>
    Public Class InternetTicketingDomainDependencyModule
        Inherits NinjectModule

        Public Overrides Sub Load()
            Bind(Of Configuration.IWebSeatingSettings)().To(Of Configuration.WebSeatingSettings)()
            Bind(Of Services.ICurrentSessionQueryService)().To(Of Services.CurrentSessionQueryService)()
        End Sub
    End Class

    ''' <summary>
    ''' Start-up of the domain layer: hands the page path settings to the URL builders.
    ''' </summary>
    Public Class InternetTicketingAppStartup
        Private ReadOnly _browsingPages As IBrowsingPagesPathConfiguration
        Private ReadOnly _ticketingPages As ITicketingPagesPathConfiguration

        Public Sub New(browsingPages As IBrowsingPagesPathConfiguration, ticketingPages As ITicketingPagesPathConfiguration)
            _browsingPages = browsingPages
            _ticketingPages = ticketingPages
        End Sub

        Public Sub RegisterSiteUrls()
            BrowsingUrls.Pages = _browsingPages
            TicketingUrls.Pages = _ticketingPages
        End Sub
    End Class

    ''' <summary>
    ''' Makes the user session id available to every request: a request that comes without one
    ''' gets a new id, whose cookie goes back with the reply.
    ''' </summary>
    Public Class UserSessionIdHttpModule
        Implements IHttpModule

        Public Sub Init(context As HttpApplication) Implements IHttpModule.Init
            AddHandler context.BeginRequest, Sub(sender, e) Ninject.ResolutionExtensions.Get(Of Vista.Connect.Services.IUserSessionService)(Vista.Web.DependencyModule.Kernel).GetUserSessionId()
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' How long an order has left: TimeLimit seconds from StartTime, its last update.
    ''' </summary>
    Public Class OrderTimeTracker
        Public Property StartTime As Date
        Public Property TimeLimit As Integer

        Public ReadOnly Property SecondsLeft As Integer
            Get
                Return Math.Max(0, CInt(Math.Floor((StartTime.AddSeconds(TimeLimit) - Date.Now).TotalSeconds)))
            End Get
        End Property

        Public ReadOnly Property HasTimeLeft As Boolean
            Get
                Return SecondsLeft > 0
            End Get
        End Property
    End Class

End Namespace
