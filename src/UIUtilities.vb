' Shared, stateless helpers that pages call to turn domain data into display values. The
' breadcrumb options are computed from settings services resolved from the kernel on each call.
' The other helpers build seat text, a column CSS class, ticket descriptions and striped-row
' classes.
Imports System.Text
Imports Ninject
Imports Vista.Web
Imports Vista.Connect
Imports Vista.Connect.Configuration
Imports Vista.Connect.Services
Imports InternetTicketing.Infrastructure
Imports InternetTicketing.Infrastructure.Localisation

Public Class UIUtilities

    Public Shared Function GetBreadcrumbOptions(cinema As Cinema, Optional isPrimaryLang As Boolean = True) As Breadcrumb.Options
        Dim clientApplicationConfigurationService As IClientApplicationConfigurationService = DependencyModule.Kernel.Get(Of IClientApplicationConfigurationService)()
        Dim ticketingProcessConcessionItemService As ITicketingProcessConcessionItemService = DependencyModule.Kernel.Get(Of ITicketingProcessConcessionItemService)()
        Dim concessionSaleSettings As IConcessionSaleSettings = DependencyModule.Kernel.Get(Of IConcessionSaleSettings)()

        ' HideConcessions is False only when concession sales are allowed and the cinema has items
        ' for the ticketing process; AndAlso skips the cinema lookup when sales are disallowed.
        Dim breadcrumbOptions As New Breadcrumb.Options With {
            .UseAltLang = Not isPrimaryLang,
            .HideConcessions = Not (concessionSaleSettings.AllowConcessionSales AndAlso ticketingProcessConcessionItemService.CinemaHasConcessionItemsForSaleForTicketingProcess(cinema)),
            .HideSeating = Not clientApplicationConfigurationService.EnableManualSeatSelection,
            .SeatFirst = clientApplicationConfigurationService.EnableSeatFirstOrdering
        }

        Return breadcrumbOptions
    End Function

    Public Shared Function GetSeatTextFromSeatInfo(seatInfoList As IEnumerable(Of Seat), rowSeatSeparator As String) As String
        Return FormattingService.FormatSeatTextFromSeatInfo(seatInfoList, rowSeatSeparator, [Shared].SeatNotAllocated)
    End Function

    Public Shared Function GetGridColClass(numberOfColumns As Integer) As String
        ' For example, 3 gives "grid-3-col"; the number is not range-checked.
        Return String.Format("grid-{0}-col", numberOfColumns)
    End Function

    Public Shared Function GetTicketDisplayDescription(ticket As GroupedTicket, isPrimaryLanguage As Boolean) As String
        Dim str As New StringBuilder()
        ' The description is taken in the primary or alternate language depending on the flag.
        str.Append(ticket.GetDisplayDescription().GetTranslation(isPrimaryLanguage))
        ' The barcode is appended in parentheses only when it is present, so a ticket with no
        ' voucher shows just its description.
        If Not String.IsNullOrEmpty(ticket.VoucherBarcode) Then
            str.AppendFormat(" ({0})", ticket.VoucherBarcode)
        End If
        Return str.ToString()
    End Function

    Public Shared Function GetAltRowClass(i As Integer) As String
        ' Index 0 gives "", 1 gives "alt", 2 gives ""; a negative odd index gives Mod -1 and so
        ' returns "".
        If i Mod 2 = 1 Then
            Return "alt"
        End If
        Return ""
    End Function
End Class
