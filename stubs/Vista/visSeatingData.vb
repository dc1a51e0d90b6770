' Stand-in for the maker's visSeatingData library (not available here): the seat plan of a session as
' the seat-map control shows it.

Namespace Global.visSeatingData

    Public Enum SeatStatus
        Free
        Taken
        ''' <summary>Held by the visitor's own order.</summary>
        Own
        Unavailable
    End Enum

    ''' <summary>
    ''' A session's auditorium: its area categories, each with its areas, rows and seats.
    ''' </summary>
    Public Class Theatre
        Public Property AreaCategories As IDictionary(Of String, AreaCategory) = New Dictionary(Of String, AreaCategory)
    End Class

    Public Class AreaCategory
        Public Property AreaCategoryCode As String
        Public Property Name As String
        ''' <summary>How many seats the visitor picks in the category.</summary>
        Public Property SeatsToAllocate As Integer
        Public Property Areas As New List(Of Area)
    End Class

    Public Class Area
        Public Property Number As Integer
        Public Property Rows As New List(Of Row)
    End Class

    Public Class Row
        Public Property Index As Integer
        Public Property PhysicalName As String
        ''' <summary>The row's places left to right; Nothing where there is a gap.</summary>
        Public Property Seats As New List(Of Seat)
    End Class

    Public Class Seat
        Public Property Name As String
        Public Property ColumnIndex As Integer
        Public Property Status As SeatStatus
        ''' <summary>The seats sold together with this one (a sofa), or Nothing.</summary>
        Public Property SeatsInGroup As IEnumerable
    End Class

End Namespace
