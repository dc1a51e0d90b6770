Namespace Domain.Routing

    Public Interface IBrowsingSiteUriProvider
    End Interface

    Public Class OverridableBrowsingSiteUriProvider
        Implements IBrowsingSiteUriProvider
    End Class

End Namespace

Namespace Domain

    ''' <summary>
    ''' Tells the browsing site of a confirmed booking: posts the cinema and booking number to the
    ''' appSetting PurchaseConfirmationCallbackUrl, when the browsing site has given one.
    ''' </summary>
    Public Class BrowsingCallbackService
        Public Sub PostPurchaseConfirmationCallback(order As Vista.Connect.Order)
            Dim url = ConfigurationManager.AppSettings("PurchaseConfirmationCallbackUrl")
            If String.IsNullOrEmpty(url) Then Return
            Using client As New Net.WebClient()
                client.UploadValues(url, New Specialized.NameValueCollection From {{"cinemaId", order.CinemaId}, {"bookingNumber", CStr(order.BookingNumber)}})
            End Using
        End Sub
    End Class

End Namespace
