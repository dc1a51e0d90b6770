<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.Payment" %>
<%@ Import Namespace="Vista.Web.Language" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><%: LanguageManager.GetText("visWebPayment", "Title") %></title>
</head>
<body>
    <% if (Model.SecureRedirectData != null) { %>
    <form id="threeDSecure" method="post" action="<%: Model.SecureRedirectData["RedirectUrl"] %>">
        <p><%: LanguageManager.GetText("visWebPayment", "Redirecting") %></p>
        <input type="hidden" name="PaReq" value="<%: Model.SecureRedirectData["PaReq"] %>" />
        <input type="hidden" name="MD" value="<%: Model.SecureRedirectData["MD"] %>" />
        <input type="hidden" name="TermUrl" value="<%: Model.SecureRedirectData["TermUrl"] %>" />
        <noscript><button type="submit"><%: LanguageManager.GetText("visWebPayment", "Continue") %></button></noscript>
    </form>
    <script>document.getElementById('threeDSecure').submit();</script>
    <% } %>
    <form id="paymentForm" runat="server">
        <it:CountdownControl ID="countdownTimer" runat="server" Visible="false" />
        <div class="payment">
            <p class="amount"><%: LanguageManager.GetText("visWebPayment", "AmountToPay") %> <%: Model.FormattingService.FormatCurrency(Model.AmountToCharge, true, null, true) %></p>
            <% if (!string.IsNullOrEmpty(Model.ValidationErrorMessage)) { %><p class="error"><%: Model.ValidationErrorMessage %></p><% } %>
            <p><label><%: Model.FieldMetadata["CardType"].LabelText %>
                <select name="card-type"><option value="VISA">Visa</option><option value="MASTERCARD">Mastercard</option></select></label></p>
            <p><label><%: Model.FieldMetadata["CardName"].LabelText %> <input type="text" name="card-name" autocomplete="cc-name" required /></label></p>
            <p><label><%: Model.FieldMetadata["CardNumber"].LabelText %> <input type="text" name="card-number" inputmode="numeric" autocomplete="cc-number" required /></label></p>
            <p><label><%: Model.FieldMetadata["CardCVC"].LabelText %> <input type="text" name="card-cvc" inputmode="numeric" autocomplete="cc-csc" required /></label></p>
            <p><label><%: Model.FieldMetadata["CardExpiryDate"].LabelText %>
                <select name="card-expiry-month" onchange="setExpiry()"><option value=""></option><% foreach (var month in norraNix.PaymentViewModel.GetMonthsOfTheYear()) { %><option><%= month %></option><% } %></select>
                <select name="card-expiry-year" onchange="setExpiry()"><option value=""></option><% for (var year = DateTime.Today.Year; year < DateTime.Today.Year + 12; year++) { %><option><%= year %></option><% } %></select></label>
                <input type="hidden" name="card-expiry" id="card-expiry" /></p>
            <% if (Model.CanSaveCardToWallet) { %><p><label><input type="checkbox" name="save-card-to-wallet" /> <%: LanguageManager.GetText("visWebPayment", "SaveCard") %></label></p><% } %>
            <button id="cancelOrder" runat="server" type="submit" formnovalidate><%: LanguageManager.GetText("visWebPayment", "CancelOrder") %></button>
            <button id="pay" runat="server" type="submit"><%: LanguageManager.GetText("visWebPayment", "Pay") %></button>
        </div>
    </form>
    <script>
        // The page reads the expiry as one date, from the month and year chosen.
        function setExpiry() {
            var form = document.getElementById('paymentForm'), month = form['card-expiry-month'].value, year = form['card-expiry-year'].value;
            document.getElementById('card-expiry').value = month && year ? year + '-' + month + '-01' : '';
        }
    </script>
</body>
</html>
