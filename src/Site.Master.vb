' On each load, the master page resolves its services from the Ninject kernel, loads every site
' group and picks the selected one from the request cookies. It then works out whether the
' alternate language is active and builds one InternetTicketingViewModel that both the header and
' footer controls receive. GetInternetTicketingViewModel and the two Populate methods read fields
' that Page_Load sets, so they are only valid after those assignments have run.
Imports Ninject
Imports Vista.Web
Imports Vista.Connect
Imports Vista.Connect.Services
Imports Vista.Web.Repository
Imports InternetTicketing.Infrastructure
Imports InternetTicketing.Domain.Services
Imports InternetTicketing.Infrastructure.Security

Partial Public Class Site
    Inherits System.Web.UI.MasterPage

    Private _siteGroups As IEnumerable(Of SiteGroup)
    Private _selectedSiteGroup As SiteGroup

    Private _siteGroupRepository As IGetAllRepository(Of SiteGroup)
    Private _configurationService As IConfigurationService
    Private _userLangService As IUserLanguageService
    Private _navigationMenuService As INavigationMenuService
    Private _formsAuthentication As IFormsAuthentication

    Protected Property IsAltLang As Boolean
    Protected Property PrimaryLanguageCultureInfo As Globalization.CultureInfo

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Services are resolved on every load instead of being injected, and all later steps in
        ' this class depend on these fields being set first.
        _siteGroupRepository = DependencyModule.Kernel.Get(Of IGetAllRepository(Of SiteGroup))()
        _configurationService = DependencyModule.Kernel.Get(Of IConfigurationService)()
        _userLangService = DependencyModule.Kernel.Get(Of IUserLanguageService)()
        _navigationMenuService = DependencyModule.Kernel.Get(Of INavigationMenuService)()
        _formsAuthentication = DependencyModule.Kernel.Get(Of IFormsAuthentication)()

        _siteGroups = _siteGroupRepository.GetAll()

        ' ToDictionary throws ArgumentException if two site groups share a name, so group names
        ' must be unique for the page to load.
        Dim selectedSiteGroupId As String = InternetTicketing.Infrastructure.SiteGroupHelpers.GetSelectedSiteGroupId(Request.Cookies, _siteGroups.ToDictionary(Function(sg) sg.Name, Function(sg) sg.ID))
        ' SingleOrDefault gives Nothing when no group has the cookie's ID, and that Nothing is
        ' then passed to the footer and menu services; it throws if two groups share the ID.
        _selectedSiteGroup = _siteGroups.SingleOrDefault(Function(sg As SiteGroup) (sg.ID = selectedSiteGroupId))

        ' The alternate language is on if the service reports it or if the query string has
        ' visLang=2; visLang=1 cannot switch it off when the service says otherwise.
        IsAltLang = _userLangService.IsAltLang() OrElse Request.QueryString("visLang") = "2"
        PrimaryLanguageCultureInfo = _configurationService.PrimaryLanguageCultureInfo

        ' The same model instance is shared, so header and footer see identical data.
        Dim viewModel As InternetTicketingViewModel = GetInternetTicketingViewModel()

        ' Either control may be absent, and the model is assigned only to those that exist.
        If HeaderControl IsNot Nothing Then
            HeaderControl.Model = viewModel
        End If

        If FooterControl IsNot Nothing Then
            FooterControl.Model = viewModel
        End If
    End Sub

    Private Function GetInternetTicketingViewModel() As InternetTicketingViewModel
        Dim viewModel As New InternetTicketingViewModel
        viewModel.PrimaryLanguageCultureInfo = _configurationService.PrimaryLanguageCultureInfo
        viewModel.IsAltLang = Me.IsAltLang
        viewModel.CurrentUser = _formsAuthentication.CurrentUser
        PopulateFooter(viewModel)
        PopulateNavigationMenu(viewModel)

        Return viewModel
    End Function

    Private Sub PopulateFooter(model As InternetTicketingViewModel)
        model.Footer = _navigationMenuService.GetFooter(_selectedSiteGroup)
    End Sub

    Private Sub PopulateNavigationMenu(model As InternetTicketingViewModel)
        model.NavigationMenu = _navigationMenuService.GetNavigationMenu(NavigationMenuOption.Online, _selectedSiteGroup, IsAltLang)
        ' The name-to-ID map is rebuilt here and replaces any SiteGroups value the service put on
        ' the menu.
        model.NavigationMenu.SiteGroups = _siteGroups.ToDictionary(Function(sg) sg.Name, Function(sg) sg.ID)
        ' The selected name comes straight from the cookies, not from _selectedSiteGroup, which
        ' was matched by ID.
        model.NavigationMenu.SelectedSiteGroup = InternetTicketing.Infrastructure.SiteGroupHelpers.GetSelectedSiteGroupName(Request.Cookies)
    End Sub
End Class
