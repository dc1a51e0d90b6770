' Turns a failed order validation into the order cart URL that carries the matching message mode.
Imports Vista.Connect.Services
Imports Vista.Web

Public Class OrderCartUrlHelper

    ''' <summary>
    ''' A valid result gives Nothing. Otherwise the first true flag wins, checked in the order
    ''' payment started, single cinema, modified elsewhere. So a result with both PaymentStarted and
    ''' OrderModifiedElsewhere yields the PaymentInProgress URL, and a failure with none of the
    ''' three gives Nothing.
    ''' </summary>
    Public Shared Function GetOrderCartUrlFromOrderValidationResult(result As ValidationResult(Of OrderErrors), isPrimaryLanguage As Boolean) As String

        If result.IsValid Then
            Return Nothing
        End If

        If result.ValidationError.PaymentStarted Then
            Return InternetTicketing.Infrastructure.Routing.TicketingUrls.GetOrderCartUrl(InternetTicketing.Infrastructure.Routing.OrderCartMessageModes.PaymentInProgress, isPrimaryLanguage)
        ElseIf result.ValidationError.CanOnlyOrderItemsForSingleCinema Then
            Return InternetTicketing.Infrastructure.Routing.TicketingUrls.GetOrderCartUrl(InternetTicketing.Infrastructure.Routing.OrderCartMessageModes.InvalidCinema, isPrimaryLanguage)
        ElseIf result.ValidationError.OrderModifiedElsewhere Then
            Return InternetTicketing.Infrastructure.Routing.TicketingUrls.GetOrderCartUrl(InternetTicketing.Infrastructure.Routing.OrderCartMessageModes.OrderModified, isPrimaryLanguage)
        End If

        Return Nothing
    End Function
End Class
