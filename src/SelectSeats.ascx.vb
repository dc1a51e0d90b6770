Partial Public Class SelectSeats
    Inherits System.Web.UI.UserControl
End Class
