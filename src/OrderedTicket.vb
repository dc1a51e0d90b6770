Public Class OrderedTicket
    Public TicketType, RecognitionId, TicketDescription As String
    Public Quantity, TotalPrice, PriceEach As Integer
    Public PackageGroup As String
    ''' <summary>
    ''' Starts empty, so vouchers can be added straight away.
    ''' </summary>
    Public Vouchers As List(Of String) = New List(Of String)()
    Public SeatCount As Integer

    ''' <summary>
    ''' Search for a particular ordered ticket type in the shopping cart by
    ''' searching for its ticket type and recognition ID.
    ''' </summary>
    Public Function FindOrderedTicketMatch(ByVal TicketType As String, ByVal RecognitionId As String) As OrderedTicket
        ' Both fields must match. In VB string equality, Nothing and an empty string compare
        ' equal.
        If TicketType = Me.TicketType And RecognitionId = Me.RecognitionId Then
            Return Me
        End If

        Return Nothing
    End Function
End Class
