Imports InternetTicketing.Infrastructure.Routing.Configuration

Namespace Infrastructure.Routing

    ''' <summary>The payment error page's messages, by its ErrCode.</summary>
    Public Enum PaymentErrorMessages
        CancelledByUser = 1
        Unspecified = 5
        PaymentPromotionFail = 6
        GatewayMessage = 7
        PaymentDeclined = 8
    End Enum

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
    ''' The page a countdown ran out on.
    ''' </summary>
    Public Enum TimeoutPageModes
        Standard
        Normal
        ShowMessage
        CartPage
        SessionCompleted
        Book
        Timed
        PaymentCountdownTimer
    End Enum

    ''' <summary>
    ''' Adds visLang=2 to a URL for the alternate language.
    ''' </summary>
    Friend Module LanguageQuery
        Friend Function WithLanguage(url As String, isPrimaryLanguage As Boolean) As String
            Return If(isPrimaryLanguage, url, AddQuery(url, "visLang", "2"))
        End Function

        Friend Function AddQuery(url As String, name As String, value As String) As String
            Return url & If(url.Contains("?"), "&", "?") & name & "=" & HttpUtility.UrlEncode(value)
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

        Public Shared Function GetCinemasDetailsUrl(cinemaId As String, isPrimaryLanguage As Boolean) As String
            Return GetCinemaDetailsUrl(cinemaId, isPrimaryLanguage, Nothing)
        End Function

        ''' <summary>The cinema's page; with the visitor's user session, so the order can go on from there.</summary>
        Public Shared Function GetCinemaDetailsUrl(cinemaId As String, isPrimaryLanguage As Boolean, userSessionId As String) As String
            Dim url = AddQuery(Pages.CinemaDetailsUrl, "cinemacode", cinemaId)
            If Not String.IsNullOrEmpty(userSessionId) Then url = AddQuery(url, "userSessionId", userSessionId)
            Return WithLanguage(url, isPrimaryLanguage)
        End Function

        Public Shared Function GetTermsAndConditionsUrl(isPrimaryLanguage As Boolean) As String
            Return WithLanguage(Pages.TermsAndConditionsUrl, isPrimaryLanguage)
        End Function

        Public Shared Function GetLoyaltyActivationRequiredPageUrl() As String
            Return Pages.LoyaltyActivationRequiredUrl
        End Function

        ''' <summary>The loyalty member's home page; after a purchase when afterPurchase, of a membership when isMembershipPurchase.</summary>
        Public Shared Function GetLoyaltyHomePageUrl(isMembershipPurchase As Boolean, afterPurchase As Boolean) As String
            Dim url = If(afterPurchase, AddQuery(Pages.LoyaltyHomeUrl, "purchased", "Y"), Pages.LoyaltyHomeUrl)
            Return If(isMembershipPurchase, AddQuery(url, "membership", "Y"), url)
        End Function

        Public Shared Function GetLoyaltyClubsUrl() As String
            Return Pages.LoyaltyClubsUrl
        End Function

        ''' <summary>The browsing site's page for a cancelled order, told which user session it was.</summary>
        Public Shared Function GetCancelOrderUrl(userSessionId As String) As String
            Return AddQuery(Pages.CancelOrderUrl, "userSessionId", userSessionId)
        End Function

        Public Shared Function GetLoyaltyForgotPasswordPageUrl() As String
            Return Pages.LoyaltyForgotPasswordUrl
        End Function

        ''' <summary>
        ''' The browsing site's sign-out page, which comes back to returnUrl when one is given.
        ''' </summary>
        Public Shared Function GetLoyaltySignOutPageUrl(returnUrl As String) As String
            If String.IsNullOrEmpty(returnUrl) Then Return Pages.LoyaltySignOutUrl
            Return Pages.LoyaltySignOutUrl & If(Pages.LoyaltySignOutUrl.Contains("?"), "&", "?") & "returnUrl=" & HttpUtility.UrlEncode(returnUrl)
        End Function
    End Class

    ''' <summary>
    ''' URLs of this site's ticketing pages, from the page paths registered at start-up.
    ''' </summary>
    Public Class TicketingUrls
        Public Shared Property Pages As ITicketingPagesPathConfiguration

        Public Shared Function GetSelectSeatsUrl(cinemaId As String, sessionId As String, isPrimaryLanguage As Boolean) As String
            Return WithLanguage(Pages.SelectSeatsUrl & "?cinemacode=" & HttpUtility.UrlEncode(cinemaId) & "&txtSessionId=" & HttpUtility.UrlEncode(sessionId), isPrimaryLanguage)
        End Function

        ''' <summary>The seat page for the order's current session.</summary>
        Public Shared Function GetSelectSeatsUrl(isPrimaryLanguage As Boolean) As String
            Return WithLanguage(Pages.SelectSeatsUrl, isPrimaryLanguage)
        End Function

        Public Shared Function GetSelectTicketsUrl(isPrimaryLanguage As Boolean) As String
            Return WithLanguage(Pages.SelectTicketsUrl, isPrimaryLanguage)
        End Function

        Public Shared Function GetSelectConcessionsUrl(isPrimaryLanguage As Boolean) As String
            Return WithLanguage(Pages.SelectConcessionsUrl, isPrimaryLanguage)
        End Function

        ''' <summary>The cart's pop-up for changing the seats of one of the order's sessions.</summary>
        Public Shared Function GetSelectSeatsPopupUrl(sessionId As String, isPrimaryLanguage As Boolean) As String
            Return WithLanguage(Pages.SelectSeatsDialogUrl & "?txtSessionId=" & HttpUtility.UrlEncode(sessionId), isPrimaryLanguage)
        End Function

        Public Shared Function GetConfirmUrl(isPrimaryLanguage As Boolean) As String
            Return WithLanguage(Pages.ConfirmUrl, isPrimaryLanguage)
        End Function

        ''' <summary>The payment error page, with ErrCode for the message.</summary>
        Public Shared Function GetPaymentErrorUrl(message As PaymentErrorMessages, isPrimaryLanguage As Boolean) As String
            Return WithLanguage(AddQuery(Pages.PaymentErrorUrl, "ErrCode", CInt(message).ToString("00")), isPrimaryLanguage)
        End Function

        Public Shared Function GetPaymentUrl(isPrimaryLanguage As Boolean) As String
            Return WithLanguage(Pages.PaymentUrl, isPrimaryLanguage)
        End Function

        ''' <summary>The confirmation of a completed booking; bookingNumber as InvokeNum SET_NUM writes it.</summary>
        Public Shared Function GetConfirmationUrl(cinemaId As String, bookingNumber As String, isPrimaryLanguage As Boolean) As String
            Return WithLanguage(AddQuery(AddQuery(Pages.ConfirmationUrl, "cinemaid", cinemaId), "bookingnumber", bookingNumber), isPrimaryLanguage)
        End Function

        ''' <summary>
        ''' The time-out page; orderLastUpdatedTime (round-trip format) lets it check that the order
        ''' it times out has not changed since.
        ''' </summary>
        Public Shared Function GetTimeoutUrl(mode As TimeoutPageModes, isPrimaryLanguage As Boolean, Optional orderLastUpdatedTime As String = "") As String
            Dim url = Pages.TimeoutUrl
            If Not String.IsNullOrEmpty(orderLastUpdatedTime) Then url &= "?orderLastUpdatedTime=" & HttpUtility.UrlEncode(orderLastUpdatedTime)
            Return WithLanguage(url, isPrimaryLanguage)
        End Function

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

    ''' <summary>
    ''' Picture URLs: the site's own under Images/, and entities' pictures by kind from the content
    ''' delivery network at appSetting ContentDeliveryUrl (width and height, when given, ask for that size).
    ''' </summary>
    Public Class ContentDelivery
        Public Shared Function TicketingSiteImage(folder As String, languageFolder As String, fileName As String) As String
            Return String.Join("/", {"Images", folder, languageFolder, fileName}.Where(Function(part) part <> ""))
        End Function

        Public Shared Function EntityImage(mediaType As Vista.Cdn.Client.CdnMediaType, name As String, width As Integer, height As Integer, keepAspectRatio As Boolean, version As Integer) As String
            Dim url = ConfigurationManager.AppSettings("ContentDeliveryUrl") & mediaType.ToString() & "/" & HttpUtility.UrlPathEncode(name)
            Return If(width > 0 OrElse height > 0, url & "?width=" & width & "&height=" & height, url)
        End Function
    End Class

End Namespace
