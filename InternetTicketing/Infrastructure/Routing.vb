Imports InternetTicketing.Infrastructure.Routing.Configuration

Namespace Infrastructure.Routing

    ''' <summary>
    ''' Why the visitor is sent to the order cart. The values are the cart's message codes
    ''' (visUtilities.CartMessage), which the cart reads from cartMessage=.
    ''' </summary>
    Public Enum OrderCartMessageModes
        None = 0
        PaymentInProgress = 2
        PaymentStarted = 2
        InvalidCinema = 3
        OrderModified = 5
        OrderNotFound = 6
        OrderUnableToUpdate = 6
        OrderTimedOut = 10
    End Enum

    ''' <summary>
    ''' Adds visLang=2 to a URL for the alternate language.
    ''' </summary>
    Friend Module LanguageQuery
        Friend Function WithLanguage(url As String, isPrimaryLanguage As Boolean) As String
            Return If(isPrimaryLanguage, url, url & If(url.Contains("?"), "&", "?") & "visLang=2")
        End Function
    End Module

    ''' <summary>
    ''' URLs of the browsing site, from the page paths registered at start-up.
    ''' </summary>
    Public Class BrowsingUrls
        Public Shared Property Pages As IBrowsingPagesPathConfiguration

        Public Shared Function GetHomeUrl(isPrimaryLanguage As Boolean) As String
            Return WithLanguage(Pages.HomeUrl, isPrimaryLanguage)
        End Function
    End Class

    ''' <summary>
    ''' URLs of this site's ticketing pages, from the page paths registered at start-up.
    ''' </summary>
    Public Class TicketingUrls
        Public Shared Property Pages As ITicketingPagesPathConfiguration

        Public Shared Function GetOnlineShopUrl(isPrimaryLanguage As Boolean) As String
            Return WithLanguage(Pages.OnlineShopUrl, isPrimaryLanguage)
        End Function

        ''' <summary>
        ''' The cart, with cartMessage=&lt;mode&gt; when there is something to tell.
        ''' </summary>
        Public Shared Function GetOrderCartUrl(Optional mode As OrderCartMessageModes = OrderCartMessageModes.None, Optional isPrimaryLanguage As Boolean = True) As String
            Dim url = Pages.OrderCartUrl
            If mode <> OrderCartMessageModes.None Then url &= "?cartMessage=" & CInt(mode)
            Return WithLanguage(url, isPrimaryLanguage)
        End Function
    End Class

End Namespace
