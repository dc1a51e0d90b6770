Namespace Domain.DataContracts

    ''' <summary>
    ''' Who receives one delivery of an order's gifts, as the cart's script posts it; Id is the
    ''' delivery's code.
    ''' </summary>
    Public Class Recipient
        Public Property Id As String
        Public Property Name As String
        Public Property Email As String
        Public Property SenderName As String
        Public Property Message As String
    End Class

End Namespace
