' User control holding a language flag and the ordered voucher tickets, which default to an empty
' sequence.
Imports Vista.Connect

Namespace Controls
    Public Class VoucherControl
        Inherits System.Web.UI.UserControl


        Public Property IsPrimaryLanguage() As Boolean
        Public Property OrderedVouchersTickets As IEnumerable(Of Ticket) = Enumerable.Empty(Of Ticket)()
    End Class
End Namespace
