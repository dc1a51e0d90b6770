' Stand-in for the maker's Vista.Connect.Formatters library (not available here): only the types and members this site uses.
Imports Vista.Connect.Configuration.Ticketing
Imports Vista.Connect.Services
Imports Vista.Web.Language

Namespace Connect.Formatters

    Public Class TicketFeeDisplayHelper

        ''' <summary>
        ''' "incl. kr 5 ticket fee" (text [Formatters] IncludedTicketFee) when fees are shown beside
        ''' the price and there is one; otherwise "".
        ''' </summary>
        Public Shared Function GetIncludedTicketFeeDescription(feeInCents As Integer?, formatter As IFormattingService, displayMode As ETicketFeeDisplayMode) As String
            If displayMode <> ETicketFeeDisplayMode.IncludedSeparateLine OrElse feeInCents.GetValueOrDefault() = 0 Then Return ""
            Return String.Format(LanguageManager.GetText("Formatters", "IncludedTicketFee", "incl. {0} ticket fee"), formatter.FormatCurrency(feeInCents.Value, True, Nothing, False))
        End Function
    End Class

End Namespace
