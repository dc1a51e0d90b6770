''' <summary>
''' Holds a seat's row and seat identifiers and joins them, row first with no separator, so row "B"
''' and seat "12" give "B12".
''' </summary>
Public Class OrderedSeat
    Public RowID As String
    Public SeatID As String

    Public ReadOnly Property SeatString As String
        Get
            Return RowID & SeatID
        End Get
    End Property

    Public Sub New(ByVal NewRowID As String, ByVal NewSeatID As String)
        RowID = NewRowID
        SeatID = NewSeatID
    End Sub

End Class
