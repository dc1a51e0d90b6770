' Stand-in for the payment gateway's page that takes a payment the buyer authorised at the gateway
' (the bank service's link page, WebPay_strLinkPage). visWebPaymentConfirm transfers the buyer here
' with the booking values once the sales server holds the payment. The payment is taken when the
' buyer's authorisation (visPayerID, visAuthID) is given and the amount is what the order's payments
' hold; the buyer then goes on to the site's finish page with visWebPay Y, or N when it is not taken.
' Served by the site's host as StandInGateway.aspx, a page, since the site reaches it by Server.Transfer.

Namespace Global.StandIn

    Public Class GatewayPage
        Inherits System.Web.UI.Page

        Protected Overrides Sub OnLoad(e As EventArgs)
            Dim request = Context.Request
            Dim order = CinemaServer.Current.GetOrder(request("visUserID"))
            Dim amount As Integer
            Dim taken = order IsNot Nothing AndAlso Not String.IsNullOrEmpty(request("visPayerID")) AndAlso Not String.IsNullOrEmpty(request("visAuthID")) AndAlso
                Integer.TryParse(request("visAmountCents"), amount) AndAlso order.Payments.Sum(Function(p) p.AmountInCents) = amount
            Context.Response.Redirect("visWebPaymentFinish.aspx?visLang=" & HttpUtility.UrlEncode(request("visLang")) & "&visWebPay=" & If(taken, "Y", "N"), False)
        End Sub
    End Class

End Namespace
