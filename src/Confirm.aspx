<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.Confirm" %>
<%@ Register TagPrefix="uc" TagName="SignInWidget" Src="~/SignInWidget.ascx" %>
<%@ Register TagPrefix="uc" TagName="SignedInWidget" Src="~/SignedInWidget.ascx" %>
<%@ Import Namespace="Vista.Web.Language" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><%: LanguageManager.GetText("Confirm", "Title") %></title>
</head>
<body>
    <form id="confirmForm" runat="server">
        <it:BreadcrumbControl ID="BreadcrumbControl" runat="server" />
        <it:CountdownControl ID="CountdownTimer" runat="server" />
        <uc:SignInWidget ID="SignInWidget" runat="server" />
        <uc:SignedInWidget ID="SignedInWidget" runat="server" />
        <it:CartControl ID="Cart" runat="server" />

        <div class="confirm">
            <% if (!string.IsNullOrEmpty(Model.ErrorMessage)) { %><p class="error"><%: Model.ErrorMessage %></p><% } %>
            <% if (Model.HasPaymentError) { %><p class="error"><%: Model.PaymentErrorMessage %></p><% } %>
            <% var fields = Model.ConfirmOrderFields ?? new Vista.Connect.ConfirmOrderFields();
               var values = new System.Collections.Generic.Dictionary<string, string> { { "Name", fields.Name }, { "Email", fields.Email }, { "Phone", fields.Phone } };
               var names = new System.Collections.Generic.Dictionary<string, string> { { "Name", "name" }, { "Email", "email" }, { "Phone", "phone" } }; %>
            <fieldset class="customer">
                <legend><%: LanguageManager.GetText("Confirm", "CustomerDetails") %></legend>
                <% foreach (var field in Model.FieldMetadata.Fields) { if (!field.Value.IsDisplayed || !names.ContainsKey(field.Key)) continue; %>
                <p><label><%: field.Value.LabelText %> <input type="<%= field.Value.IsEmail ? "email" : "text" %>" name="<%= names[field.Key] %>" value="<%: values[field.Key] %>"<%= field.Value.IsRequired ? " required" : "" %> /></label>
                    <% if (IsPostBack && field.Value.IsRequired && string.IsNullOrWhiteSpace(values[field.Key])) { %><span class="error"><%: string.Format(LanguageManager.GetText("Confirm", "FieldRequired"), field.Value.LabelText) %></span><% } %></p>
                <% } %>
                <% var terms = Model.FieldMetadata["AgreeToTerms"]; if (terms.IsDisplayed) { %>
                <p><label><input type="checkbox" name="terms-conditions-agree"<%= fields.AgreeToTerms ? " checked" : "" %><%= terms.IsRequired ? " required" : "" %> /> <%: terms.LabelText %></label>
                    <a href="<%: InternetTicketing.Infrastructure.Routing.BrowsingUrls.GetTermsAndConditionsUrl(IsPrimaryLanguage) %>" target="_blank"><%: LanguageManager.GetText("Confirm", "TermsLink") %></a>
                    <% if (IsPostBack && terms.IsRequired && !fields.AgreeToTerms) { %><span class="error"><%: LanguageManager.GetText("Confirm", "AgreeToTermsRequired") %></span><% } %></p>
                <% } %>
            </fieldset>

            <% if (Model.DisplayPostageDetails) { var shop = Model.Shop; %>
            <fieldset class="delivery-address">
                <legend><%: LanguageManager.GetText("Confirm", "DeliveryAddress") %></legend>
                <% foreach (var field in shop.DeliveryAddressMetaData.Fields) { %>
                <p><label><%: field.Value.LabelText %> <input type="text" name="delivery-<%= field.Key.ToLowerInvariant() %>" value="<%: shop.DeliveryAddressFields == null ? "" : DataBinder.Eval(shop.DeliveryAddressFields, field.Key) %>"<%= field.Value.IsRequired ? " required" : "" %> /></label></p>
                <% } %>
                <% if (Model.DisplayGiftWrappingDetails) { %>
                <p><label><input type="checkbox" name="is-gift-wrapped"<%= shop.IsGiftWrapped ? " checked" : "" %> /> <%: LanguageManager.GetText("Confirm", "GiftWrapping") %></label></p>
                <p><label><%: LanguageManager.GetText("Confirm", "GiftMessage") %> <input type="text" name="gift-message" value="<%: shop.GiftMessage %>" /></label></p>
                <% } %>
                <p><label><input type="checkbox" name="billing-same-as-delivery" checked onclick="document.getElementById('billing-address').style.display = this.checked ? 'none' : 'block'" /> <%: LanguageManager.GetText("Confirm", "BillingSameAsDelivery") %></label></p>
            </fieldset>
            <fieldset id="billing-address" class="billing-address" style="display: none">
                <legend><%: LanguageManager.GetText("Confirm", "BillingAddress") %></legend>
                <% foreach (var field in shop.BillingAddressMetaData.Fields) { %>
                <p><label><%: field.Value.LabelText %> <input type="text" name="billing-<%= field.Key.ToLowerInvariant() %>" /></label></p>
                <% } %>
            </fieldset>
            <% } %>

            <% if (Model.PaymentMethods.PaymentIsRequired && Model.IsDisplayingPaymentMethods) { %>
            <fieldset class="payment-methods">
                <legend><%: LanguageManager.GetText("Confirm", "PaymentMethod") %></legend>
                <p><label><input type="radio" name="payment-method" value="vista-card-capture" checked /> <%: LanguageManager.GetText("Confirm", "CardCapture") %></label></p>
                <% foreach (var card in Model.PaymentMethods.CardWallets) { %>
                <p id="wallet-<%: card.AccessToken %>"><label><input type="radio" name="payment-method" value="card-wallet" onclick="document.getElementById('card-in-wallet').value='<%: card.AccessToken %>'" />
                    <%: card.CardType %> <%: card.MaskedCardNumber %></label>
                    <button type="button" onclick="deleteWalletCard('<%: card.AccessToken %>')"><%: LanguageManager.GetText("Confirm", "DeleteCard") %></button></p>
                <% } %>
                <input type="hidden" id="card-in-wallet" name="card-in-wallet" />
            </fieldset>
            <% } %>

            <% if (Model.IsMultiSessionAllowed) { %><button id="continueShopping" runat="server" type="submit" formnovalidate><%: LanguageManager.GetText("Confirm", "ContinueShopping") %></button><% } %>
            <button id="cancelOrder" runat="server" type="submit" formnovalidate><%: LanguageManager.GetText("Confirm", "CancelOrder") %></button>
            <button id="next" runat="server" type="submit"><%: LanguageManager.GetText("Confirm", "Next") %></button>
        </div>
        <input id="txtDateOrderChanged" type="hidden" runat="server" />
    </form>
    <script>
        // A saved card is deleted through the page method, then taken off the page.
        function deleteWalletCard(token) {
            var request = new XMLHttpRequest();
            request.open('POST', 'Confirm.aspx/DeleteCardFromCardWallet');
            request.setRequestHeader('Content-Type', 'application/json; charset=utf-8');
            request.onload = function () { if (request.status === 200) { var row = document.getElementById('wallet-' + token); row.parentNode.removeChild(row); } };
            request.send(JSON.stringify({ cardWalletToken: token }));
        }
    </script>
</body>
</html>
