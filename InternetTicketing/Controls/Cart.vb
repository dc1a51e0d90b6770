Imports InternetTicketing.Domain.Services

Namespace Controls.Cart

    ''' <summary>
    ''' One line of the cart: either tickets that share a type, unit price and voucher, or a single
    ''' concession entry. Quantity and TotalPriceInCents belong to the whole line, not to one item.
    ''' </summary>
    Public Class CartTicketViewModel
        Public Property Description As String
        Public Property Quantity As Integer
        Public Property TotalPriceInCents As Long
        ''' <summary>
        ''' The seats of every ticket in the group, joined with ", ". It is empty when none of them
        ''' carry seats, and concession lines leave it Nothing.
        ''' </summary>
        Public Property Seats As String
    End Class

    Public Class CartSessionViewModel
        Public Property SessionId As Integer
        Public Property FilmTitle As String
        Public Property ShowTime As Date
        Public Property ScreenName As String
        ''' <summary>The visitor may change the session's seats from the cart.</summary>
        Public Property IsDisplayingChangeSeatsLink As Boolean
        Public Property Tickets As New List(Of CartTicketViewModel)
        Public Property Concessions As New List(Of CartTicketViewModel)
    End Class

    Public Class CartViewModel
        Public Property Sessions As New List(Of CartSessionViewModel)
        ''' <summary>
        ''' The booking fee and the total are copied from the order, not summed from the lines, so
        ''' they always match what the order itself says.
        ''' </summary>
        Public Property BookingFeeInCents As Integer
        Public Property TotalInCents As Integer
    End Class

    ''' <summary>
    ''' Turns an order into what the cart shows: its sessions with their tickets grouped by type and
    ''' price, its concessions, the booking fee and the total.
    ''' </summary>
    Public Class CartMapper
        Private ReadOnly _configuration As IInternetTicketingConfigurationService

        Public Sub New(configuration As IInternetTicketingConfigurationService)
            _configuration = configuration
        End Sub

        ''' <summary>
        ''' Sessions without tickets are skipped, so their concessions are not shown either. Tickets
        ''' are grouped by the key "type|unit price|voucher". For example, two tickets of one type
        ''' at 1250 cents without a voucher become one line with Quantity 2 and TotalPriceInCents
        ''' 2500, while a third of that type with a voucher barcode gets a line of its own. Each
        ''' line takes its description from its first ticket. A concession's total is its quantity
        ''' times its unit price in Long, for example 3 × 450 = 1350.
        ''' </summary>
        Public Function MapToCartViewModel(order As Vista.Connect.Order, isPrimaryLanguage As Boolean) As CartViewModel
            Dim cart As New CartViewModel With {.BookingFeeInCents = order.BookingFeeInCents, .TotalInCents = order.TotalPrice}
            For Each orderSession In order.Sessions.Where(Function(s) s.Tickets.Any())
                ' The change-seats flag is set only when the site-wide manual seat selection
                ' switch is on and the session itself allows seat selection.
                cart.Sessions.Add(New CartSessionViewModel With {
                    .SessionId = orderSession.Id,
                    .FilmTitle = orderSession.Session.FilmTitle.GetTranslation(isPrimaryLanguage),
                    .ShowTime = orderSession.Session.Showtime,
                    .ScreenName = orderSession.Session.ScreenName.GetTranslation(isPrimaryLanguage),
                    .IsDisplayingChangeSeatsLink = _configuration.EnableManualSeatSelection AndAlso orderSession.IsSeatSelectionAvailable,
                    .Tickets = orderSession.Tickets.GroupBy(Function(t) t.TicketTypeCode & "|" & t.PriceEachInCents & "|" & t.VoucherBarcode).
                        Select(Function(g) New CartTicketViewModel With {
                            .Description = g.First().GetDisplayDescription().GetTranslation(isPrimaryLanguage), .Quantity = g.Count(),
                            .TotalPriceInCents = g.Sum(Function(t) CLng(t.PriceEachInCents)), .Seats = String.Join(", ", g.SelectMany(Function(t) t.Seats))}).ToList(),
                    .Concessions = orderSession.Concessions.Select(Function(c) New CartTicketViewModel With {
                            .Description = c.GetDisplayDescription().GetTranslation(isPrimaryLanguage), .Quantity = c.Quantity, .TotalPriceInCents = CLng(c.Quantity) * c.PriceInCents}).ToList()})
            Next
            Return cart
        End Function
    End Class

End Namespace
