Partial Public Class SelectSeats
End Class
