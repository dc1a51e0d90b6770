' Stand-in for the maker's Vista.Connect.Utilities library (not available here): only the types and members this site uses.

Namespace Connect.Utilities

    Public Class WebClientUtilities
        ''' <summary>The web-client order of the order's user session, as the order database holds it.</summary>
        Public Function GetWebClientOrderFromConnectOrder(order As Order, keepOrderLocked As Boolean) As WebClient.Order
            Dim outcome As String = Nothing
            Return New WebClient.Order(order.UserSessionId, "", outcome, "", "", keepOrderLocked)
        End Function
    End Class

End Namespace
