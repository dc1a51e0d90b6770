' Stand-in for the maker's Vista.Connect.Utilities library (not available here): only the types and members this site uses.

Namespace Connect.Utilities

    Public Class WebClientUtilities
        Public Function GetWebClientOrderFromConnectOrder(order As Order, keepOrderLocked As Boolean) As WebClient.Order
            Throw New NotImplementedException("Loyalty sign-in, the master page, and paying with points (visPayWithPoints.aspx)")
        End Function
    End Class

End Namespace
