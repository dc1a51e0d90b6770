Namespace Infrastructure.Routing.Configuration

    ''' <summary>
    ''' A web.config section naming page URLs, one attribute per page, e.g.
    ''' &lt;browsingPaths Home="http://cinema.example/" /&gt;.
    ''' </summary>
    Public Class PagesConfigurationSection
        Inherits ConfigurationSection

        ''' <summary>
        ''' Keys compare ignoring case, so a lookup of "home" finds the attribute Home. If both Home
        ''' and HOME are written as attributes, the one read last wins.
        ''' </summary>
        Private ReadOnly _pages As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' The section declares no attributes of its own, so the base class routes every attribute
        ''' here. Storing it and returning True marks it as handled, so an attribute with any page
        ''' name is accepted rather than raising a configuration error.
        ''' </summary>
        Protected Overrides Function OnDeserializeUnrecognizedAttribute(name As String, value As String) As Boolean
            _pages(name) = value
            Return True
        End Function

        ''' <summary>
        ''' The configured URL of the page, or defaultUrl when the section does not name it.
        ''' </summary>
        Public Function GetPageUrl(pageName As String, defaultUrl As String) As String
            ' url is only used when TryGetValue finds the name. A page configured with an empty
            ' value therefore yields "", not defaultUrl. For example, CancelOrder="" leaves
            ' IsCustomCancelOrderPageConfigured False, just as leaving the attribute out does.
            Dim url As String = Nothing
            Return If(_pages.TryGetValue(pageName, url), url, defaultUrl)
        End Function
    End Class

    ''' <summary>
    ''' Gives every page its default URL, for a site whose web.config names none.
    ''' </summary>
    Public Class DefaultPageBuilder
        ''' <summary>
        ''' Has the same signature as PagesConfigurationSection.GetPageUrl, so either can back the
        ''' _pageUrl delegate of the two page configurations. Every lookup returns its fallback:
        ''' "Home" gives "/" and "OrderCart" gives "OrderCart.aspx".
        ''' </summary>
        Public Function GetPageUrl(pageName As String, defaultUrl As String) As String
            Return defaultUrl
        End Function
    End Class

    ''' <summary>
    ''' These are the page URLs behind BrowsingUrls.Pages. Values are used as written, absolute or
    ''' relative, and BrowsingUrls appends query strings and visLang to them.
    ''' </summary>
    Public Interface IBrowsingPagesPathConfiguration
        ReadOnly Property HomeUrl As String
        ReadOnly Property LoyaltyForgotPasswordUrl As String
        ReadOnly Property LoyaltySignUpUrl As String
        ReadOnly Property LoyaltySignOutUrl As String
        ReadOnly Property LoyaltyClubsUrl As String
        ReadOnly Property CinemaDetailsUrl As String
        ReadOnly Property CancelOrderUrl As String
        ReadOnly Property IsCustomCancelOrderPageConfigured As Boolean
        ReadOnly Property TermsAndConditionsUrl As String
        ReadOnly Property LoyaltyActivationRequiredUrl As String
        ReadOnly Property LoyaltyHomeUrl As String
    End Interface

    ''' <summary>
    ''' These are the page URLs behind TicketingUrls.Pages. TicketingUrls appends the query strings,
    ''' such as cinemacode, txtSessionId, ErrCode and cartMessage.
    ''' </summary>
    Public Interface ITicketingPagesPathConfiguration
        ReadOnly Property OnlineShopUrl As String
        ReadOnly Property OrderCartUrl As String
        ReadOnly Property SelectTicketsUrl As String
        ReadOnly Property SelectSeatsUrl As String
        ReadOnly Property SelectSeatsDialogUrl As String
        ReadOnly Property SelectConcessionsUrl As String
        ReadOnly Property ConfirmUrl As String
        ReadOnly Property TimeoutUrl As String
        ReadOnly Property PaymentUrl As String
        ReadOnly Property PaymentErrorUrl As String
        ReadOnly Property ConfirmationUrl As String
    End Interface

    ''' <summary>
    ''' The pages of the browsing site (home, cinemas, loyalty), which lives outside this site.
    ''' </summary>
    Public Class BrowsingPagesConfiguration
        Implements IBrowsingPagesPathConfiguration

        ''' <summary>
        ''' Takes a page name and a default URL and returns the URL to use. It is bound once in the
        ''' constructor to the web.config section or to the default builder, and each property calls
        ''' it on every read.
        ''' </summary>
        Private ReadOnly _pageUrl As Func(Of String, String, String)

        ''' <summary>
        ''' Used when web.config has the page section, so configured pages override the defaults
        ''' below.
        ''' </summary>
        Public Sub New(section As PagesConfigurationSection)
            _pageUrl = AddressOf section.GetPageUrl
        End Sub

        ''' <summary>
        ''' Used when web.config names no pages, so every property returns its default.
        ''' </summary>
        Public Sub New(builder As DefaultPageBuilder)
            _pageUrl = AddressOf builder.GetPageUrl
        End Sub

        Public ReadOnly Property HomeUrl As String Implements IBrowsingPagesPathConfiguration.HomeUrl
            Get
                ' "/" is the fallback for Home. Most other browsing pages fall back to HomeUrl, so
                ' an unconfigured page sends the visitor to the configured or default home page.
                Return _pageUrl("Home", "/")
            End Get
        End Property

        Public ReadOnly Property LoyaltyForgotPasswordUrl As String Implements IBrowsingPagesPathConfiguration.LoyaltyForgotPasswordUrl
            Get
                ' The empty default means there is no page to link to; callers receive "".
                Return _pageUrl("LoyaltyForgotPassword", "")
            End Get
        End Property

        Public ReadOnly Property LoyaltySignUpUrl As String Implements IBrowsingPagesPathConfiguration.LoyaltySignUpUrl
            Get
                Return _pageUrl("LoyaltySignUp", "")
            End Get
        End Property

        Public ReadOnly Property LoyaltySignOutUrl As String Implements IBrowsingPagesPathConfiguration.LoyaltySignOutUrl
            Get
                ' The default is HomeUrl rather than a literal, so with only Home configured,
                ' sign-out returns the configured Home value.
                Return _pageUrl("LoyaltySignOut", HomeUrl)
            End Get
        End Property

        Public ReadOnly Property LoyaltyClubsUrl As String Implements IBrowsingPagesPathConfiguration.LoyaltyClubsUrl
            Get
                Return _pageUrl("LoyaltyClubs", HomeUrl)
            End Get
        End Property

        ''' <summary>A cinema's page, which shows its sessions; the cinema is added as ?cinemacode=.</summary>
        Public ReadOnly Property CinemaDetailsUrl As String Implements IBrowsingPagesPathConfiguration.CinemaDetailsUrl
            Get
                ' BrowsingUrls.GetCinemaDetailsUrl adds cinemacode to whatever this returns. On a
                ' site without CinemaDetails, the link becomes the home URL with ?cinemacode=
                ' appended.
                Return _pageUrl("CinemaDetails", HomeUrl)
            End Get
        End Property

        ''' <summary>The browsing site's own page for a cancelled order, if it has one.</summary>
        Public ReadOnly Property CancelOrderUrl As String Implements IBrowsingPagesPathConfiguration.CancelOrderUrl
            Get
                ' "" marks that the browsing site has no cancelled-order page of its own;
                ' IsCustomCancelOrderPageConfigured tests for exactly that.
                Return _pageUrl("CancelOrder", "")
            End Get
        End Property

        Public ReadOnly Property IsCustomCancelOrderPageConfigured As Boolean Implements IBrowsingPagesPathConfiguration.IsCustomCancelOrderPageConfigured
            Get
                ' Reads CancelOrderUrl through the delegate on each call. It is True only for a
                ' configured, non-empty CancelOrder value.
                Return CancelOrderUrl <> ""
            End Get
        End Property

        Public ReadOnly Property TermsAndConditionsUrl As String Implements IBrowsingPagesPathConfiguration.TermsAndConditionsUrl
            Get
                Return _pageUrl("TermsAndConditions", HomeUrl)
            End Get
        End Property

        Public ReadOnly Property LoyaltyActivationRequiredUrl As String Implements IBrowsingPagesPathConfiguration.LoyaltyActivationRequiredUrl
            Get
                Return _pageUrl("LoyaltyActivationRequired", HomeUrl)
            End Get
        End Property

        Public ReadOnly Property LoyaltyHomeUrl As String Implements IBrowsingPagesPathConfiguration.LoyaltyHomeUrl
            Get
                Return _pageUrl("LoyaltyHome", HomeUrl)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The pages of this ticketing site.
    ''' </summary>
    Public Class TicketingPagesConfiguration
        Implements ITicketingPagesPathConfiguration

        Private ReadOnly _pageUrl As Func(Of String, String, String)

        Public Sub New(section As PagesConfigurationSection)
            _pageUrl = AddressOf section.GetPageUrl
        End Sub

        Public Sub New(builder As DefaultPageBuilder)
            _pageUrl = AddressOf builder.GetPageUrl
        End Sub

        Public ReadOnly Property OnlineShopUrl As String Implements ITicketingPagesPathConfiguration.OnlineShopUrl
            Get
                ' Ticketing defaults are bare page names, so unconfigured links are relative to
                ' the page that renders them.
                Return _pageUrl("OnlineShop", "visShop.aspx")
            End Get
        End Property

        Public ReadOnly Property OrderCartUrl As String Implements ITicketingPagesPathConfiguration.OrderCartUrl
            Get
                ' TicketingUrls.GetOrderCartUrl adds "?cartMessage=" directly. A configured
                ' OrderCart value that already holds a query string would get a second "?".
                Return _pageUrl("OrderCart", "OrderCart.aspx")
            End Get
        End Property

        Public ReadOnly Property SelectTicketsUrl As String Implements ITicketingPagesPathConfiguration.SelectTicketsUrl
            Get
                Return _pageUrl("SelectTickets", "visSelectTickets.aspx")
            End Get
        End Property

        Public ReadOnly Property SelectSeatsUrl As String Implements ITicketingPagesPathConfiguration.SelectSeatsUrl
            Get
                Return _pageUrl("SelectSeats", "visSelectSeats.aspx")
            End Get
        End Property

        Public ReadOnly Property SelectSeatsDialogUrl As String Implements ITicketingPagesPathConfiguration.SelectSeatsDialogUrl
            Get
                Return _pageUrl("SelectSeatsDialog", "SelectSeatsDialog.aspx")
            End Get
        End Property

        Public ReadOnly Property SelectConcessionsUrl As String Implements ITicketingPagesPathConfiguration.SelectConcessionsUrl
            Get
                Return _pageUrl("SelectConcessions", "visSelectConcessions.aspx")
            End Get
        End Property

        Public ReadOnly Property ConfirmUrl As String Implements ITicketingPagesPathConfiguration.ConfirmUrl
            Get
                Return _pageUrl("Confirm", "Confirm.aspx")
            End Get
        End Property

        Public ReadOnly Property TimeoutUrl As String Implements ITicketingPagesPathConfiguration.TimeoutUrl
            Get
                ' GetTimeoutUrl appends "?orderLastUpdatedTime=" to this value as it stands.
                Return _pageUrl("Timeout", "visTimeOut.aspx")
            End Get
        End Property

        Public ReadOnly Property PaymentErrorUrl As String Implements ITicketingPagesPathConfiguration.PaymentErrorUrl
            Get
                ' GetPaymentErrorUrl adds ErrCode with a two-digit value, for example
                ' PaymentDeclined gives ErrCode=08.
                Return _pageUrl("PaymentError", "visPaymentError.aspx")
            End Get
        End Property

        Public ReadOnly Property PaymentUrl As String Implements ITicketingPagesPathConfiguration.PaymentUrl
            Get
                Return _pageUrl("Payment", "visWebPayment.aspx")
            End Get
        End Property

        Public ReadOnly Property ConfirmationUrl As String Implements ITicketingPagesPathConfiguration.ConfirmationUrl
            Get
                Return _pageUrl("Confirmation", "visConfirmation.aspx")
            End Get
        End Property
    End Class

End Namespace
