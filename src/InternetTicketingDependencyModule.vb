' Configures a Ninject kernel for the internet ticketing web application by mapping interfaces to
' concrete classes. The constructor stores a web instance, a service URL and cache settings, and
' Load turns them into a log path, REST endpoint URIs and a cache timeout before calling the
' private Bind methods in turn. Cached repositories use a decorator pair: the caching class is
' bound for general use, and the plain repository is bound only for injection into that caching
' class. Some bindings read HttpContext.Current when an instance is resolved, so those services
' can only be built during a web request.
Imports System.Web
Imports Ninject.Modules
Imports Ninject.Web.Common
Imports Vista.Connect
Imports Vista.Connect.Configuration
Imports Vista.Connect.Configuration.Cinema
Imports Vista.Connect.Configuration.GiftStore
Imports Vista.Connect.Configuration.Ticketing
Imports Vista.Connect.Email
Imports Vista.Connect.Loyalty
Imports Vista.Connect.Loyalty.Preferences
Imports Vista.Connect.Loyalty.Services
Imports Vista.Connect.Repositories
Imports Vista.Connect.Repositories.Caching
Imports Vista.Connect.Repositories.DCEngine
Imports Vista.Connect.Repositories.LoyaltyWebService
Imports Vista.Connect.Repositories.OData
Imports Vista.Connect.Repositories.WebClientRepositories
Imports Vista.Connect.SalesServerClient
Imports Vista.Connect.SecurityBehaviours
Imports Vista.Connect.Services
Imports Vista.Connect.ThirdPartyMemberTickets
Imports Vista.Connect.TicketPriceScheme
Imports Vista.Connect.TranslationLoaders
Imports Vista.Connect.TranslationLoaders.Order
Imports Vista.Connect.WebClient
Imports Vista.Connect.WebClient.Interfaces
Imports Vista.Connect.WebClient.Services
Imports Vista.Connect.WebClient.Services.CardWallet
Imports Vista.Connect.WSVistaWebClient.ServiceProxy
Imports Vista.Connect.WSVistaWebClient.ServiceProxy.PublicApiClients
Imports Vista.Data
Imports Vista.PricingPlatform.PricingEngine
Imports Vista.ServiceLocation
Imports Vista.Web
Imports Vista.Web.Caching
Imports Vista.Web.Contexts
Imports Vista.Web.Data
Imports Vista.Web.Domain
Imports Vista.Web.Repository
Imports Vista.Web.Utilities
Imports Vista.WebServices.Security
Imports Vista.WebServices.Security.Configuration
Imports Vista.WebServices.Security.Repositories
Imports Vista.WebServices.Security.Repositories.DCEngine
Imports Vista.WebServices.Security.Services
Imports VistaPricingPlatform.ConnectRepository
Imports InternetTicketing.Domain
Imports InternetTicketing.Domain.Configuration
Imports InternetTicketing.Domain.Configuration.GiftStore
Imports InternetTicketing.Domain.Cookies
Imports InternetTicketing.Domain.Emails
Imports InternetTicketing.Domain.Services
Imports InternetTicketing.Domain.Routing
Imports InternetTicketing.Infrastructure
Imports InternetTicketing.Infrastructure.Routing
Imports InternetTicketing.Infrastructure.Security

''' <summary>
''' Ninject module whose Load registers every binding; it needs a kernel, which Ninject supplies
''' when the module is loaded.
''' </summary>
Public Class InternetTicketingDependencyModule
  Inherits NinjectModule

  ''' <summary>
  ''' Used only to work out the log file path in Load.
  ''' </summary>
  Private ReadOnly _vistaWebInstance As InternetTicketing.Infrastructure.Mobile.VistaWebInstance
  ''' <summary>
  ''' Base address that the REST loyalty and ticketing endpoint URIs are built from.
  ''' </summary>
  Private ReadOnly _webClientServiceUrl As String
  ''' <summary>
  ''' Supplies the configuration cache timeout in minutes, which BindRepositories uses for every
  ''' caching repository.
  ''' </summary>
  Private ReadOnly _cacheSettings As InternetTicketing.Domain.ICacheSettings

  ''' <summary>
  ''' Only stores its arguments; no binding happens until Ninject calls Load.
  ''' </summary>
  Public Sub New(vistaWebInstance As InternetTicketing.Infrastructure.Mobile.VistaWebInstance, webClientServiceUrl As String, cacheSettings As InternetTicketing.Domain.ICacheSettings)
    _webClientServiceUrl = webClientServiceUrl
    _cacheSettings = cacheSettings
    _vistaWebInstance = vistaWebInstance
  End Sub

  ''' <summary>
  ''' Called once by Ninject when the module is loaded into a kernel. The order matters: the URI
  ''' fields must be set before BindServices reads them, and BindSecurity can only see bindings that
  ''' already exist when it runs.
  ''' </summary>
  Public Overrides Sub Load()
    ' Worked out once here and captured by both logger bindings, so every logger writes to the
    ' same path.
    Dim logFilePath = InternetTicketingApplication.LogFileName(_vistaWebInstance)
    ' ToConstructor with no scope builds a new Vista.Web.Logger on every resolution, while the
    ' next line shares one WebClient.Logger instance across the whole kernel.
    Bind(Of Vista.Web.ILogger)().ToConstructor(Function(c) New Vista.Web.Logger(logFilePath, InternetTicketingApplication.TraceLog))
    Bind(Of WebClient.ILogger)().ToConstant(New WebClient.Logger(logFilePath, InternetTicketingApplication.TraceLog))

    ' Wraps this kernel so that code using the static ServiceLocator resolves from the same
    ' container. It is also bound as a constant, so injected consumers get this exact provider
    ' object.
    Dim serviceLocationProvider As IServiceLocationProvider = New NinjectServiceLocatorProvider(Kernel)
    ServiceLocator.SetLocationProvider(serviceLocationProvider)
    Bind(Of IServiceLocationProvider)().ToConstant(serviceLocationProvider)

    ' One DCEngine per HTTP request. Ninject sets the AppId property after construction, so that
    ' value is not available inside the DCEngine constructor.
    Bind(Of Vista.Data.DCEngine)().To(GetType(Vista.Data.DCEngine)).InRequestScope().WithPropertyValue("AppId", InternetTicketingApplication.DatabaseAppId)

    Bind(GetType(IVSSProxyFactory)).To(GetType(VSSProxyFactory))
    Bind(GetType(IVSSClientFactory)).To(GetType(VSSClientFactory))

    ' New Uri requires an absolute URI, so a bad service URL makes Load throw a UriFormatException
    ' here before any later bindings are made.
    Dim loyaltySvcUri = New Uri(UrlUtilities.AppendPageToUrl("RESTLoyalty.svc/", _webClientServiceUrl))
    Dim ticketingSvcUri = New Uri(UrlUtilities.AppendPageToUrl("RESTTicketing.svc/", _webClientServiceUrl))

    ' Scoped to the request like DCEngine, so all consumers within one request share the same
    ' DataServices built with the database app id.
    Bind(Of DataServices)().ToConstructor(Function(c) New DataServices(InternetTicketingApplication.DatabaseAppId)).InRequestScope()
    Bind(Of CardWalletClient)().ToSelf()

    ' These fields must be assigned before BindServices runs, because WithConstructorArgument
    ' there captures the field values when the binding is created. If the order were swapped,
    ' Nothing would be passed.
    _loyaltySvcUri = loyaltySvcUri
    _ticketingSvcUri = ticketingSvcUri

    ' Runs first because it computes the cache timeout from _cacheSettings, and every caching
    ' repository binding uses that timeout.
    BindRepositories()
    BindSettings()
    BindServices()
    BindPropertyLoaders()

    ' Runs after the other bindings, so its check on IClientApiIdentityService sees bindings from
    ' this module and from any modules loaded earlier.
    BindSecurity()
    BindWebComponents()

    ' Runs last because it loads two further modules into the same kernel.
    BindTicketContractPricingEngine()
  End Sub

  ''' <summary>
  ''' Set in Load and read by BindServices for the RestLoyaltyService binding.
  ''' </summary>
  Private _ticketingSvcUri As Uri
  ''' <summary>
  ''' Set in Load and read by BindServices for both RestLoyaltyService and RestLoyaltyClient.
  ''' </summary>
  Private _loyaltySvcUri As Uri

  ''' <summary>
  ''' Maps each entity type to the loader that fills in its translated text. Ninject picks the
  ''' loader through the closed generic interface, so each entity type here has exactly one loader.
  ''' </summary>
  Private Sub BindPropertyLoaders()
    Bind(Of IEntityTranslationsLoader(Of Attribute))().To(Of AttributeTranslationsLoader)()
    Bind(Of IEntityTranslationsLoader(Of Vista.Connect.Cinema))().To(Of CinemaTranslationsLoader)()
    Bind(Of IEntityTranslationsLoader(Of Vista.Connect.Concession))().To(Of ConcessionTranslationsLoader)()
    Bind(Of IEntityTranslationsLoader(Of Vista.Connect.Ticket))().To(Of TicketTranslationsLoader)()
    Bind(Of IEntityTranslationsLoader(Of Vista.Connect.Order))().To(Of OrderTranslationsLoader)()
    Bind(GetType(IEntityTranslationsLoader(Of ConcessionItem))).To(Of ConcessionItemTranslationsLoader)()
  End Sub

  ''' <summary>
  ''' Registers domain and application services. None of these sets a scope, so Ninject's default
  ''' transient scope gives a new instance each time a service is resolved.
  ''' </summary>
  Private Sub BindServices()
    Bind(GetType(IDomainService(Of Vista.Connect.Cinema))).To(GetType(DomainService(Of Vista.Connect.Cinema)))
    Bind(GetType(IConfigurationService)).To(GetType(ConfigurationService))
    ' InternetTicketingConfigurationService serves three interfaces. With no scope set, each
    ' interface resolution builds its own instance, not one shared object.
    Bind(GetType(IClientApplicationConfigurationService)).To(GetType(InternetTicketingConfigurationService))
    Bind(GetType(IInternetTicketingConfigurationService)).To(GetType(InternetTicketingConfigurationService))
    Bind(GetType(IClientApplicationIdentifiers)).To(GetType(InternetTicketingConfigurationService))
    Bind(GetType(IFormattingService)).To(GetType(FormattingService))
    ' The lambda runs at each activation, so the service gets the request in progress at that
    ' moment. If it is resolved outside a web request, HttpContext.Current is Nothing and reading
    ' Request fails.
    Bind(GetType(ISalesAvailabilitySecurityOverrideService)).To(GetType(SalesAvailabilitySecurityOverrideService)).
      WithConstructorArgument("request", Function(context) System.Web.HttpContext.Current.Request)
    Bind(GetType(IAttributeService)).To(GetType(AttributeService))
    Bind(GetType(INavigationMenuService)).To(GetType(NavigationMenuService))
    Bind(GetType(ISessionAreaCategoryService)).To(GetType(SessionAreaCategoryService))
    Bind(GetType(IConceptAttributeService)).To(GetType(ConceptAttributeService))
    Bind(GetType(ICinemaEventService)).To(GetType(CinemaEventService))
    Bind(GetType(ICinemaService)).To(GetType(CinemaService))
    Bind(GetType(IGiftStoreService)).To(GetType(GiftStoreService))
    Bind(GetType(IMovieService)).To(GetType(MovieService))
    Bind(GetType(ISessionService)).To(GetType(SessionService))
    Bind(GetType(ISimilarSessionTicketPriceGroupingService)).To(GetType(SimilarSessionTicketPriceGroupingService))
    Bind(GetType(IFilmPersonService)).To(GetType(FilmPersonService))
    Bind(GetType(IThirdPartyMemberTicketValidationService)).To(GetType(ThirdPartyMemberTicketValidationService))
    Bind(GetType(IThirdPartyMemberTicketService)).To(GetType(ThirdPartyMemberTicketService))
    Bind(GetType(IOrderSessionService)).To(GetType(OrderSessionService))
    Bind(GetType(IOrderValidationService)).To(GetType(OrderValidationService))
    Bind(GetType(IOrderTicketsValidationService)).To(GetType(OrderTicketsValidationService))
    Bind(GetType(IOnlineVoucherValidationService)).To(GetType(OnlineVoucherValidationService))
    Bind(GetType(IVoucherService)).To(GetType(VoucherService))
    Bind(GetType(IOrderService)).To(GetType(OrderService))
    Bind(GetType(IOrderCancellationService)).To(GetType(OrderCancellationService))
    Bind(GetType(IOrderTimeoutService)).To(GetType(OrderTimeoutService))
    Bind(GetType(IOrderTicketService)).To(GetType(OrderTicketService))
    Bind(GetType(IOrderConcessionService)).To(GetType(OrderConcessionService))
    Bind(GetType(ITicketDataService)).To(GetType(TicketDataService))
    Bind(GetType(ISalesAvailabilityService)).To(GetType(SalesAvailabilityService))
    Bind(GetType(ICardWalletService)).To(GetType(CardWalletService))
    Bind(GetType(IMobileDeviceService)).To(GetType(MobileDeviceService))
    Bind(GetType(IConfirmOrderFieldConfigurationService)).To(GetType(ConfirmOrderFieldConfigurationService))
    Bind(GetType(IOrderDeliveryAddressConfigurationService)).To(GetType(OrderDeliveryAddressConfigurationService))
    Bind(GetType(IPaymentFieldConfigurationService)).To(GetType(PaymentFieldConfigurationService))
    Bind(GetType(IOrderPaymentService)).To(GetType(OrderPaymentService))
    Bind(GetType(IOrderConfirmService)).To(GetType(OrderConfirmService))
    Bind(GetType(IOrderEmailService)).To(GetType(OrderEmailService))
    ' One sender object is shared by the whole kernel; it delegates to the shared
    ' SendGiftStoreConfirmationEmail method.
    Bind(Of Vista.Payments.Web.GiftStoreConfirmationEmailSender)().ToConstant(New Vista.Payments.Web.GiftStoreConfirmationEmailSender(AddressOf visPaymentFinishCommon.SendGiftStoreConfirmationEmail))
    Bind(GetType(IOrderLoyaltyService)).To(GetType(OrderLoyaltyService))
    Bind(GetType(ISiteGroupService)).To(GetType(SiteGroupService))
    Bind(GetType(IMaxPaymentAttemptsService)).To(GetType(MaxPaymentAttemptsService))
    ' A new HttpContextWrapper is created for each resolution, so the cookie reflects the current
    ' request. HttpContextWrapper rejects a null context, so this resolves only during a request.
    Bind(GetType(IUserLanguageService)).To(GetType(UserLanguageCookie)).
      WithConstructorArgument("httpContext", Function(context) New HttpContextWrapper(HttpContext.Current))
    ' Same per-resolution context wrapping as the user language binding, so forms authentication
    ' acts on the current request.
    Bind(GetType(IFormsAuthentication)).To(GetType(AspFormsAuthentication)).
      WithConstructorArgument("httpContext", Function(context) New HttpContextWrapper(HttpContext.Current))
    ' The user session cookie likewise gets a wrapper over the live context whenever it is
    ' resolved.
    Bind(GetType(IUserSessionService)).To(GetType(UserSessionCookie)).
      WithConstructorArgument("httpContext", Function(context) New HttpContextWrapper(HttpContext.Current))
    ' The same class is also bound to ILoyaltyMemberSessionRepository in BindRepositories. Each
    ' binding creates its own instance.
    Bind(GetType(ILoyaltyMemberClubService)).To(GetType(LoyaltyMemberSessionRepository))
    Bind(GetType(IJsonWebClient)).To(GetType(JsonWebClient))
    Bind(GetType(IConcessionItemService)).To(GetType(ConcessionItemService))
    Bind(GetType(ITicketingProcessConcessionItemService)).To(GetType(TicketingProcessConcessionItemService))
    Bind(GetType(ISalesProfileService)).To(GetType(SalesProfileService))
    Bind(GetType(IOnlineStoreEmailService)).To(GetType(OnlineStoreEmailService))
    Bind(GetType(IDynamicTicketAvailabilityService)).To(GetType(DynamicTicketAvailabilityService))

    ' Both URIs are matched to constructor parameters by name, so renaming either parameter in
    ' RestLoyaltyService would break activation.
    Bind(GetType(IRestLoyaltyService)).To(GetType(RestLoyaltyService)).
      WithConstructorArgument("loyaltySvcUri", _loyaltySvcUri).WithConstructorArgument("ticketingSvcUri", _ticketingSvcUri)
    Bind(GetType(ILoyaltyRewardService)).To(GetType(LoyaltyRewardService))
    Bind(GetType(ILoyaltyAccountService)).To(GetType(LoyaltyAccountService))

    ' The client is bound to itself and receives only the loyalty endpoint. The ticketing URI is
    ' not passed to it.
    Bind(GetType(RestLoyaltyClient)).ToSelf().WithConstructorArgument("restLoyaltyServiceUri", _loyaltySvcUri)

    Bind(GetType(ILoyaltyEmailService)).To(GetType(LoyaltyEmailService))
    Bind(GetType(ILoyaltyMemberActivationService)).To(GetType(LoyaltyMemberActivationService))
    Bind(GetType(LoyaltyClient.ILoyaltyWebServiceClient)).To(GetType(LoyaltyClient.LoyaltyWebServiceClient))
    Bind(GetType(IAuthenticationService)).To(GetType(AuthenticationService))
    Bind(GetType(ILoyaltyMemberService)).To(GetType(LoyaltyMemberService))

    Bind(GetType(ILoyaltyClubDataService)).To(GetType(LoyaltyClubDataService))
    ' Loyalty member data is cached through a session-based implementation, not the memory cache
    ' used by repositories.
    Bind(GetType(ILoyaltyMemberCacheService)).To(GetType(SessionLoyaltyMemberCache))
    Bind(GetType(ILoyaltyPreferenceService)).To(GetType(LoyaltyPreferenceService))
    Bind(GetType(IMembershipProgramService)).To(GetType(MembershipProgramService))
    Bind(Of ISessionExpiryService)().To(Of SessionExpiryService)()

    ' These repositories are registered with the services rather than in BindRepositories; Ninject
    ' treats them the same either way.
    Bind(Of IAdvanceBookingRuleRepository)().To(Of AdvanceBookingRuleRepository)()
    Bind(Of IAdvanceBookingRuleExceptionRepository)().To(Of AdvanceBookingRuleExceptionRepository)()
    Bind(Of IScheduledFilmSessionService)().To(Of ScheduledFilmSessionService)()
    Bind(Of SignInUserInterfaceService)().ToSelf()
    Bind(Of IConcessionPrintingService)().To(Of ConcessionPrintingService)()
    ' Time is reached through an injectable provider, so a substitute binding can control the
    ' clock that consumers see.
    Bind(GetType(IDateTimeProvider)).To(GetType(DateTimeProvider))
    Bind(Of IBusinessDayService)().To(Of BusinessDayService)()
    Bind(Of ILoyaltyMemberRecognitionService)().To(Of LoyaltyMemberRecognitionService)()
    Bind(Of IConcessionPromotionService)().To(Of ConcessionPromotionService)()

    Bind(Of IChildConcessionItemRepository)().To(Of ChildConcessionItemRepository)()

    ' Translation loaders for child and session ticket entities, in addition to those in
    ' BindPropertyLoaders. Each closed generic type still has a single loader.
    Bind(GetType(IEntityTranslationsLoader(Of SessionTicketType))).To(Of SessionTicketTypeTranslationsLoader)()
    Bind(GetType(IEntityTranslationsLoader(Of ChildTicket))).To(Of ChildTicketTranslationsLoader)()
    Bind(GetType(IEntityTranslationsLoader(Of ChildConcessionItem))).To(Of ChildConcessionItemTranslationsLoader)

    ' Session state also gets a fresh wrapper over HttpContext.Current on each resolution.
    Bind(GetType(IUserSessionStateService)).To(GetType(UserSessionStateService)).
      WithConstructorArgument("httpContext", Function(context) New HttpContextWrapper(HttpContext.Current))
    Bind(Of IBrowsingSiteUriProvider)().To(Of OverridableBrowsingSiteUriProvider)()
    Bind(Of BrowsingCallbackService)().ToSelf()

    Bind(Of ICinemaTimeQueryService)().To(Of CinemaTimeQueryService)()

    Bind(Of ILoyaltyMemberUserSessionCacheService)().To(Of LoyaltyMemberUserSessionCacheService)()
  End Sub

  ''' <summary>
  ''' Registers settings classes. Each one is transient, so settings are built again each time they
  ''' are injected.
  ''' </summary>
  Private Sub BindSettings()
    ' One class serves both the display and the required field interfaces for billing addresses,
    ' and again for delivery addresses below. Each resolution still creates a separate instance.
    Bind(GetType(IBillingAddressDisplayFieldSettings)).To(GetType(BillingAddressFieldSettings))
    Bind(GetType(IBillingAddressRequiredFieldSettings)).To(GetType(BillingAddressFieldSettings))
    Bind(GetType(IConcessionSaleSettings)).To(GetType(ConcessionSaleSettings))
    Bind(GetType(IDatabaseConnectionIdentifiers)).To(GetType(DatabaseConnectionIdentifiers))
    Bind(GetType(IDeliveryAddressDisplayFieldSettings)).To(GetType(DeliveryAddressFieldSettings))
    Bind(GetType(IDeliveryAddressRequiredFieldSettings)).To(GetType(DeliveryAddressFieldSettings))
    Bind(GetType(IGiftStoreSettings)).To(GetType(GiftStoreSettings))
    Bind(GetType(ILoyaltyCommunicationSettings)).To(GetType(LoyaltyCommunicationSettings))
    Bind(GetType(ILoyaltyItemSettings)).To(GetType(LoyaltyItemSettings))
    ' Two ThirdPartyMemberTicketsSettings classes exist in different imported namespaces, so both
    ' are fully qualified. The Connect one serves the general interface and the Domain one serves
    ' the client interface.
    Bind(GetType(IThirdPartyMemberTicketsSettings)).To(GetType(Vista.Connect.Configuration.ThirdPartyMemberTicketsSettings))
    Bind(GetType(IThirdPartyMemberTicketsClientSettings)).To(GetType(InternetTicketing.Domain.Configuration.ThirdPartyMemberTicketsSettings))
    Bind(GetType(ILoyaltyActivationPurchaseEmailUrls)).To(GetType(LoyaltyActivationPurchaseEmailUrls))
    Bind(GetType(ILoyaltyPaymentSettings)).To(GetType(LoyaltyPaymentSettings))
    Bind(GetType(ICardCapturePaymentSettings)).To(GetType(CardCapturePaymentSettings))
    Bind(GetType(IPrintAtHomeSettings)).To(GetType(PrintAtHomeSettings))
    Bind(GetType(IPrinterFriendlyShowtimesSettings)).To(GetType(PrinterFriendlyShowtimesSettings))
    Bind(GetType(ICinemaPaymentSettings)).To(GetType(CinemaPaymentSettings))
    Bind(GetType(ICinemaDisplaySettings)).To(GetType(CinemaDisplaySettings))
    Bind(GetType(ISessionDisplaySettings)).To(GetType(SessionDisplaySettings))
    Bind(Of ILanguageSettings)().To(Of LanguageSettings)()
    Bind(GetType(IErrorMessageDisplaySettings)).To(GetType(ErrorMessageDisplaySettings))
    Bind(Of IBusinessDaySettings)().To(Of BusinessDaySettings)()

    Bind(Of ISalesServerCommunicationSettings)().To(Of SalesServerCommunicationSettings)()

    Bind(Of ICartDisplaySettings)().To(Of CartDisplaySettings)()
  End Sub

  ''' <summary>
  ''' Registers repositories and caches. Where a caching decorator exists, two bindings share the
  ''' same interface: the plain class carries a WhenInjectedInto condition naming the caching class,
  ''' and the caching class is unconditional. Ninject prefers a binding whose condition matches, so
  ''' only the decorator receives the plain class, and every other consumer receives the decorator.
  ''' </summary>
  Private Sub BindRepositories()

    ' Qualified because InternetTicketing.Domain also has an ICacheSettings, the type of the
    ' _cacheSettings field.
    Bind(Of Vista.Web.Caching.ICacheSettings)().To(Of CacheSettings)()

    ' The four-argument TimeSpan constructor takes days, hours, minutes and seconds, so a setting
    ' of 15 gives 00:15:00, and 90 gives 01:30:00. The same value is passed as expirationTime to
    ' every caching repository below.
    Dim cacheTimeout = New TimeSpan(0, 0, _cacheSettings.ConfigurationSettingsCacheTimeoutInMinutes, 0)

    ' Open generic bindings: a request for ICache(Of Film), for example, is satisfied by
    ' MemoryCache(Of Film). The allow-null variant maps the same way.
    Bind(GetType(ICache(Of ))).To(GetType(MemoryCache(Of )))
    Bind(GetType(IAllowNullCache(Of ))).To(GetType(AllowNullMemoryCache(Of )))

    'ALLOWING SINGLE/ALL REPOSITORIES FOR RECEIVING FETCH-TYPES FROM SERVICES PROVIDED BY THE LOYALTY WEBSITE
    Bind(Of IGetSingleRepository(Of BaseData))().To(Of BaseDataRepository)().WhenInjectedInto(Of CachingSingleRepository(Of BaseData))()
    ' A consumer asking for IGetSingleRepository(Of BaseData) gets this caching wrapper. The
    ' wrapper's own dependency on the same interface matches the conditional binding above it, so
    ' it receives BaseDataRepository instead of another wrapper, which prevents endless recursion.
    Bind(Of IGetSingleRepository(Of BaseData))().To(Of CachingSingleRepository(Of BaseData))().WithConstructorArgument("expirationTime", cacheTimeout)
    Bind(Of IGetAllRepository(Of Club))().To(Of ClubRepository)()
    Bind(Of IGetSingleRepository(Of LoyaltySettings))().To(Of LoyaltySettingsRepository)()

    Bind(Of IGetAllRepository(Of Attribute))().To(Of AttributeRepository)().WhenInjectedInto(Of CachingGetAllRepository(Of Attribute))()
    ' Attribute lookups through IGetAllRepository, and through IAttributeRepository on the next
    ' lines, each go through their own caching wrapper with the shared timeout. Binding order does
    ' not matter because the conditional binding wins inside the wrapper.
    Bind(Of IGetAllRepository(Of Attribute))().To(Of CachingGetAllRepository(Of Attribute))().WithConstructorArgument("expirationTime", cacheTimeout)
    Bind(Of IAttributeRepository)().To(Of CachingAttributeRepository)().WithConstructorArgument("expirationTime", cacheTimeout)
    Bind(Of IAttributeRepository)().To(Of AttributeRepository)().WhenInjectedInto(Of CachingAttributeRepository)()
    Bind(Of IGetAllRepository(Of Vista.Connect.Cinema))().To(Of CinemaRepository)()
    Bind(Of IGetAllRepository(Of FilmPersonLink))().To(Of FilmPersonLinkRepository)()
    Bind(Of IGetAllRepository(Of Language))().To(Of LanguageRepository)()
    Bind(Of IGetAllRepository(Of SessionAttributeLink))().To(Of SessionAttributeLinkRepository)()
    ' Session repository binding used by services that enumerate all sessions.
    Bind(Of IGetAllRepository(Of Vista.Connect.Session))().To(Of SessionRepository)()
    Bind(Of IGetAllRepository(Of Vista.Connect.Session))().To(Of SessionRepository)()
    Bind(Of IGetAllRepository(Of SessionAreaCategory))().To(Of SessionAreaCategoryRepository)()
    ' ConfigurationRepository also serves IConfigurationRepository, but only beneath the cached
    ' named binding further down.
    Bind(Of IGetAllRepository(Of Setting))().To(Of ConfigurationRepository)()
    Bind(Of IGetAllRepository(Of SiteGroupCinemaLink))().To(Of SiteGroupCinemaLinkRepository)()
    Bind(Of IGetAllRepository(Of ScheduledFilm))().To(Of ScheduledFilmRepository)()
    Bind(Of IGetAllRepository(Of MembershipProgram))().To(Of MembershipProgramRepository)()
    Bind(Of IGetAllRepository(Of LoyaltyCinema))().To(Of LoyaltyCinemaRepository)()
    Bind(Of IGetAllRepository(Of Person))().To(Of PersonRepository)()
    Bind(Of IGetAllRepository(Of PreferenceType))().To(Of PreferenceTypeRepository)()
    Bind(Of IGetAllRepository(Of Preference))().To(Of PreferenceRepository)()

    Bind(Of IGetAllRepository(Of ScheduledFilmSalesProfileLink))().To(Of ScheduledFilmSalesProfileLinkRepository)()
    Bind(Of IGetAllRepository(Of SalesProfile))().To(Of SalesProfileRepository)()
    Bind(Of IGetAllRepository(Of AdvanceBooking))().To(Of AdvanceBookingRepository)()
    Bind(Of IGetAllRepository(Of Film))().To(Of FilmRepository)()

    'START Get Repositories from INETTIX Terminal Web
    Bind(Of IGetAllRepository(Of SiteGroup))().To(Of SiteGroupRepository)()
    ' These read-only repositories use ODataRepository(Of T) or dedicated classes. None of them is
    ' wrapped in a cache here.
    Bind(Of IGetAllRepository(Of Loyalty.Preferences.Genre))().To(Of ODataLoyaltyGenrePreferenceRepository)()
    Bind(Of IReadOnlyRepository(Of Person))().To(Of ODataRepository(Of Person))
    Bind(Of IReadOnlyRepository(Of Film))().To(Of ODataRepository(Of Film))
    Bind(Of IReadOnlyRepository(Of FilmGenre))().To(Of ODataRepository(Of FilmGenre))
    Bind(Of IReadOnlyRepository(Of FilmPersonLink))().To(Of ODataRepository(Of FilmPersonLink))
    ' Read-only attribute access goes straight to AttributeRepository and skips the caching
    ' wrapper used for IGetAllRepository(Of Attribute).
    Bind(Of IReadOnlyRepository(Of Attribute))().To(Of AttributeRepository)()
    Bind(Of IReadOnlyRepository(Of Vista.Connect.Cinema))().To(Of CinemaRepository)()
    Bind(Of IReadOnlyRepository(Of CinemaEvent))().To(Of CinemaEventRepository)()
    Bind(Of IReadOnlyRepository(Of ScheduledFilm))().To(Of ODataRepository(Of ScheduledFilm))
    'END Get Repositories from INETTIX Terminal Web

    Bind(Of IReadOnlyRepository(Of SiteGroupCinemaLink))().To(Of SiteGroupCinemaLinkRepository)()

    'ALLOWING SINGLE/ALL REPOSITORIES FOR RECEIVING FETCH-TYPES FROM SERVICES
    Bind(Of IGetAllRepository(Of MemberModuleCardVerifier))().To(Of MemberModuleCardVerifierRepository)().WhenInjectedInto(Of CachingGetAllRepository(Of MemberModuleCardVerifier))()
    ' Card verifiers follow the same decorator pair as attributes, with a cached enumeration over
    ' MemberModuleCardVerifierRepository.
    Bind(Of IGetAllRepository(Of MemberModuleCardVerifier))().To(Of CachingGetAllRepository(Of MemberModuleCardVerifier))().WithConstructorArgument("expirationTime", cacheTimeout)

    Bind(Of IAreaCategoryRepository)().To(Of AreaCategoryRepository)()
    Bind(Of IChildTicketRepository)().To(Of ChildTicketRepository)()
    Bind(Of ICinemaEventRepository)().To(Of CinemaEventRepository)()
    Bind(Of ILoyaltyConfigurationRepository)().To(Of LoyaltyConfigurationRepository)()

    ' This uses a name rather than WhenInjectedInto. The next binding applies whenever any
    ' ancestor in the resolution chain is this named binding, so ConfigurationRepository is used
    ' anywhere beneath the caching repository, not only as its direct dependency.
    Bind(Of IConfigurationRepository)().To(Of CachingConfigurationRepository)().Named("cachedConfigurationRepository").WithConstructorArgument("expirationTime", cacheTimeout)
    Bind(Of IConfigurationRepository)().To(Of ConfigurationRepository)().WhenAnyAnchestorNamed("cachedConfigurationRepository")
    ' Session attribute links, film person links, session time ranges and concession promotions
    ' each use the caching and plain decorator pair with the shared timeout.
    Bind(Of ISessionAttributeLinkRepository)().To(Of CachingSessionAttributeLinkRepository)().WithConstructorArgument("expirationTime", cacheTimeout)
    Bind(Of ISessionAttributeLinkRepository)().To(Of SessionAttributeLinkRepository)().WhenInjectedInto(Of CachingSessionAttributeLinkRepository)()
    Bind(Of IFilmPersonLinkRepository)().To(Of CachingFilmPersonLinkRepository)().WithConstructorArgument("expirationTime", cacheTimeout)
    Bind(Of IFilmPersonLinkRepository)().To(Of FilmPersonLinkRepository)().WhenInjectedInto(Of CachingFilmPersonLinkRepository)()

    Bind(Of IScheduledFilmSessionTimeRangeRepository)().To(Of ScheduledFilmSessionTimeRangeRepository)().WhenInjectedInto(Of CachingScheduledFilmSessionTimeRangeRepository)()
    Bind(Of IScheduledFilmSessionTimeRangeRepository)().To(Of CachingScheduledFilmSessionTimeRangeRepository)().WithConstructorArgument("expirationTime", cacheTimeout)

    Bind(Of IConcessionPromotionRepository)().To(Of CachingConcessionPromotionRepository)().WithConstructorArgument("expirationTime", cacheTimeout)
    Bind(Of IConcessionPromotionRepository)().To(Of ConcessionPromotionRepository)().WhenInjectedInto(Of CachingConcessionPromotionRepository)()

    Bind(Of IDeliveryMethodRepository)().To(Of DeliveryMethodRepository)()
    Bind(Of IEntityLanguageRepository)().To(Of EntityLanguageRepository)()
    Bind(Of IFilmRepository)().To(Of FilmRepository)()
    Bind(Of ILoyaltyMemberActivationRepository)().To(Of LoyaltyMemberActivationRepository)()
    Bind(Of ILoyaltyMemberSessionRepository)().To(Of LoyaltyMemberSessionRepository)()
    ' The order repositories that follow have no caching wrappers, so every call reaches the
    ' underlying implementation.
    Bind(Of IOrderConcessionRepository)().To(Of OrderConcessionRepository)()

    Bind(Of IConcessionItemRepository)().To(Of ConcessionItemRepository)()
    Bind(Of IConcessionItemAlternatesRepository)().To(Of ConcessionItemAlternatesRepository)()
    Bind(Of IConcessionItemPackageRepository)().To(Of ConcessionItemPackageRepository)()
    Bind(Of IOrderDeliveryRepository)().To(Of OrderDeliveryRepository)()
    Bind(Of IOrderTicketRepository)().To(Of OrderTicketRepository)()
    Bind(Of IOrderRepository)().To(Of OrderRepository)()
    Bind(Of IOrderWebPaymentDataRepository)().To(Of OrderWebPaymentDataRepository)()
    ' Not supporting caching for it yet.
    Bind(Of IOrderPrintStreamRepository)().To(Of OrderPrintStreamRepository)()

    ' ISessionRepository maps to the same class as IGetAllRepository(Of Session); each binding
    ' still creates its own instance.
    Bind(Of ISessionRepository)().To(Of SessionRepository)()
    Bind(Of ISessionAreaCategoryRepository)().To(Of SessionAreaCategoryRepository)()
    Bind(Of IScheduledFilmRepository)().To(Of ScheduledFilmRepository)()


    ' Ticket lookups are cached: consumers get CachingTicketRepository, and only that class
    ' receives the plain TicketRepository.
    Bind(Of ITicketRepository)().To(Of CachingTicketRepository)().WithConstructorArgument("expirationTime", cacheTimeout)
    Bind(Of ITicketRepository)().To(Of TicketRepository)().WhenInjectedInto(Of CachingTicketRepository)()

    Bind(Of ITicketTypeBarcodeRepository)().To(Of TicketTypeBarcodeRepository)()
    Bind(Of IWebPaymentConfigRepository)().To(Of WebPaymentConfigRepository)()
    Bind(Of ITicketPriceFeeRepository)().To(Of TicketPriceFeeRepository)()
    Bind(Of ITicketPromotionRepository)().To(Of TicketPromotionRepository)()
    Bind(Of IPersonRepository)().To(Of PersonRepository)()

    Bind(Of ISessionTicketTypeValidationService)().To(Of SessionTicketTypeValidationService)()
    ' This should be loader that loads from DB
    ' minitix uses the names of entities instead of real database entities...
    Bind(GetType(IPropertyLoader(Of ))).To(GetType(EmptyPropertyLoader(Of )))

    ' Clients are looked up by identifier through the dedicated ClientRepository.
    Bind(Of IIdentifiableRepository(Of Client))().To(Of ClientRepository)()

    Bind(Of IScheduledFilmSalesProfileLinkRepository)().To(Of ScheduledFilmSalesProfileLinkRepository)()
    Bind(Of ISalesProfileRepository)().To(Of SalesProfileRepository)()

    Bind(Of IAdvanceBookingRepository)().To(Of AdvanceBookingRepository)()

    Bind(Of IConcessionPrintRepository)().To(Of ConcessionPrintRepository)()

    ' Client-side ticket limit and validation settings are registered here along with the
    ' repositories.
    Bind(Of ITicketOrderLimitClientSettings)().To(Of TicketOrderLimitClientSettings)()
    Bind(Of ITicketValidationClientSettings)().To(Of TicketValidationClientSettings)()

    ' The caching read-only repository for languages depends on IGetAllRepository(Of Language).
    ' The conditional binding on the next line gives it LanguageRepository, while other consumers
    ' of that interface get LanguageRepository directly through the earlier unconditional binding,
    ' uncached.
    Bind(Of IReadOnlyRepository(Of Language))().To(Of CachingReadOnlyRepository(Of Language))().WithConstructorArgument("expirationTime", cacheTimeout)
    Bind(Of IGetAllRepository(Of Language))().To(Of LanguageRepository)().WhenInjectedInto(Of CachingReadOnlyRepository(Of Language))()

    Bind(Of ICinemaOperatorRepository)().To(Of CinemaOperatorRepository)()

    Bind(Of IOrderPaymentRepository)().To(Of OrderPaymentRepository)()

    Bind(Of IDuplicatePaymentService)().To(Of DuplicatePaymentService)()

    ' LoyaltyCommunicationSettings also serves ILoyaltyCommunicationSettings in BindSettings, so
    ' this is a second, separately instanced mapping of the same class.
    Bind(GetType(IWebClientLoyaltyCommunicationSettings)).To(GetType(LoyaltyCommunicationSettings))

    Bind(Of IWebClientSessionTicketTypeRepository)().To(Of WebClientSessionTicketTypeRepository)()
  End Sub

  ''' <summary>
  ''' Registers API authorization, client profile and permission types, and the security settings.
  ''' </summary>
  Private Sub BindSecurity()

    Bind(Of ISecurityBehaviourAuthorizer)().To(Of SecurityBehaviourAuthorizer)()
    Bind(Of IAllowAccessToCinemaServerNameBehaviour)().To(Of AllowAccessToCinemaServerNameBehaviour)()
    Bind(Of IAllowTicketPriceOverrideBehaviour)().To(Of AllowTicketPriceOverrideBehaviour)()
    Bind(Of IClientApiIdentityProvider)().To(Of ClientApiIdentityProvider)()

    Bind(Of IApiAuthorizationService)().To(Of ApiAuthorizationService)()

    Bind(Of IClientApiProfileService)().To(Of ClientApiProfileService)()
    Bind(Of IClientApiProfileRepository)().To(Of ClientApiProfileRepository)()
    Bind(Of IClientApiPermissionRepository)().To(Of ClientApiPermissionRepository)()
    Bind(Of IClientApiPermissionService)().To(Of ClientApiPermissionService)()

    ' The settings values are fixed here rather than read from configuration. Authentication is
    ' off, the anonymous profile is named Public, HTTPS is not required, and service metadata is
    ' published.
    Bind(Of ISecuritySettings)().To(Of SecuritySettings)().
      WithConstructorArgument("enableAuthentication", False).
      WithConstructorArgument("anonymousProfileName", "Public").
      WithConstructorArgument("requireHttpsConnections", False).
      WithConstructorArgument("publishServiceMetadata", True)

    ' Token lookups go through CachingClientApiTokenRepository. No expirationTime argument is
    ' passed, unlike the other caching repositories here.
    Bind(Of IClientApiTokenRepository)().To(Of CachingClientApiTokenRepository)()
    Bind(Of IClientApiTokenRepository)().To(Of ClientApiTokenRepository)().WhenInjectedInto(Of CachingClientApiTokenRepository)()

    ' A default is added only when no binding for IClientApiIdentityService exists yet, so one
    ' registered by an earlier-loaded module is kept. A binding added later would sit beside this
    ' one instead of replacing it.
    If Not Kernel.GetBindings(GetType(IClientApiIdentityService)).Any() Then
      Bind(Of IClientApiIdentityService)().To(Of GenericClientApiIdentityService)()
    End If
  End Sub

  ''' <summary>
  ''' Registers access to the current HttpContextBase and to request parameters through injectable
  ''' abstractions.
  ''' </summary>
  Private Sub BindWebComponents()
    Bind(Of IHttpContextBaseProvider)().To(Of HttpContextBaseProvider)()
    Bind(Of IWebRequestParameterRepository)().To(Of WebRequestParameterRepository)()
  End Sub

  ''' <summary>
  ''' Registers pricing platform types, then loads the pricing engine modules into the same kernel.
  ''' </summary>
  Private Sub BindTicketContractPricingEngine()
    ' The pricing platform settings come from DisabledPricingPlatformSettings, while the validator
    ' and ticket price scheme service are still bound normally.
    Bind(Of IPricingPlatformSettings)().To(Of DisabledPricingPlatformSettings)()
    Bind(Of IPricingPlatformConfigurationValidator)().To(Of PricingPlatformConfigurationValidator)()
    Bind(Of ITicketPriceSchemeService)().To(Of TicketPriceSchemeService)()
    ' Kernel.Load runs the Load method of each module in the list, adding their bindings to this
    ' kernel after everything above has been registered.
    Kernel.Load(New List(Of NinjectModule) From {New PricingEngineDependencyModule, New PricingEngineConnectRepositoryDependencyModule})
  End Sub
End Class
