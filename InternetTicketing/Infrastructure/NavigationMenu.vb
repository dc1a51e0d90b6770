Imports Vista.Connect
Imports Vista.Web.Language
Imports Vista.Web.Repository

Namespace Infrastructure

    ''' <summary>The parts of the site that the navigation menu links to.</summary>
    Public Enum NavigationMenuOption
        Online
        GiftStore
    End Enum

    Public Class NavigationMenuItem
        Public Property [Option] As NavigationMenuOption
        Public Property Text As String
        Public Property Url As String
    End Class

    ''' <summary>The menu of the master page's header; SiteGroups maps each site group's name to its ID.</summary>
    Public Class NavigationMenu
        Public ReadOnly Property Items As New List(Of NavigationMenuItem)
        Public Property SelectedNavItem As NavigationMenuOption
        Public Property SiteGroups As IDictionary(Of String, String)
        Public Property SelectedSiteGroup As String
    End Class

    ''' <summary>The master page's footer: the site group and the cinemas in it.</summary>
    Public Class Footer
        Public Property SiteGroupName As String
        Public ReadOnly Property Cinemas As New List(Of Cinema)
    End Class

    ''' <summary>What the master page's header and footer show.</summary>
    Public Class InternetTicketingViewModel
        Public Property PrimaryLanguageCultureInfo As Globalization.CultureInfo
        Public Property IsAltLang As Boolean
        Public Property CurrentUser As Security.IInternetTicketingPrincipal
        Public Property Footer As Footer
        Public Property NavigationMenu As NavigationMenu
    End Class

    Public Interface INavigationMenuService
        Function GetFooter(siteGroup As SiteGroup) As Footer
        Function GetNavigationMenu(selectedNavItem As NavigationMenuOption, siteGroup As SiteGroup, isAltLang As Boolean) As NavigationMenu
    End Interface

    ''' <summary>
    ''' The menu links to the films (the home page) and, when the gift store is shown, to the gift store;
    ''' its texts are section [NavigationMenu] of the language files.
    ''' </summary>
    Public Class NavigationMenuService
        Implements INavigationMenuService

        Private ReadOnly _configurationService As Services.IConfigurationService
        Private ReadOnly _siteGroupCinemaLinkRepository As IGetAllRepository(Of SiteGroupCinemaLink)
        Private ReadOnly _cinemaRepository As IReadOnlyRepository(Of Cinema)

        Public Sub New(configurationService As Services.IConfigurationService, siteGroupCinemaLinkRepository As IGetAllRepository(Of SiteGroupCinemaLink), cinemaRepository As IReadOnlyRepository(Of Cinema))
            _configurationService = configurationService
            _siteGroupCinemaLinkRepository = siteGroupCinemaLinkRepository
            _cinemaRepository = cinemaRepository
        End Sub

        Public Function GetFooter(siteGroup As SiteGroup) As Footer Implements INavigationMenuService.GetFooter
            Dim footer As New Footer()
            If siteGroup Is Nothing Then Return footer
            footer.SiteGroupName = siteGroup.Name
            footer.Cinemas.AddRange(_siteGroupCinemaLinkRepository.GetAll().Where(Function(l) l.SiteGroupId = siteGroup.ID).
                                    Select(Function(l) _cinemaRepository.GetById(l.CinemaId)).Where(Function(c) c IsNot Nothing))
            Return footer
        End Function

        Public Function GetNavigationMenu(selectedNavItem As NavigationMenuOption, siteGroup As SiteGroup, isAltLang As Boolean) As NavigationMenu Implements INavigationMenuService.GetNavigationMenu
            Dim menu As New NavigationMenu With {.SelectedNavItem = selectedNavItem}
            menu.Items.Add(New NavigationMenuItem With {.Option = NavigationMenuOption.Online, .Text = LanguageManager.GetText("NavigationMenu", "Online"), .Url = Routing.BrowsingUrls.GetHomeUrl(Not isAltLang)})
            If _configurationService.DisplayGiftStores Then
                menu.Items.Add(New NavigationMenuItem With {.Option = NavigationMenuOption.GiftStore, .Text = LanguageManager.GetText("NavigationMenu", "GiftStore"), .Url = Routing.TicketingUrls.GetOnlineShopUrl(Not isAltLang)})
            End If
            Return menu
        End Function
    End Class

    ''' <summary>The visitor's site group is the one named by the SiteGroup cookie.</summary>
    Public Class SiteGroupHelpers
        Private Const CookieName As String = "SiteGroup"

        ''' <summary>The ID of the chosen site group, or Nothing when none or an unknown one is chosen.</summary>
        Public Shared Function GetSelectedSiteGroupId(cookies As HttpCookieCollection, siteGroupIdsByName As Dictionary(Of String, String)) As String
            Dim id As String = Nothing
            Dim name = GetSelectedSiteGroupName(cookies)
            If name IsNot Nothing Then siteGroupIdsByName.TryGetValue(name, id)
            Return id
        End Function

        Public Shared Function GetSelectedSiteGroupName(cookies As HttpCookieCollection) As String
            Dim cookie = cookies(CookieName)
            Return If(cookie Is Nothing, Nothing, HttpUtility.UrlDecode(cookie.Value))
        End Function
    End Class

End Namespace
