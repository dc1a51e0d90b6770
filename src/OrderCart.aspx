<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.OrderCart" %>
<%@ Import Namespace="Vista.Web.Language" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><%: LanguageManager.GetText("OrderCart", "Title") %></title>
</head>
<body>
    <form id="frmOrderCart" runat="server">
        <it:CountdownControl ID="countdownTimer" runat="server" />
        <p class="cart-message"><asp:Label ID="lblMessageText" runat="server" /></p>
        <it:CartControl ID="Cart" runat="server" />

        <% if (ibtnCancelOrder.Visible && Cart.Order != null) { %>
        <ul class="cart-remove">
            <% foreach (var orderSession in Cart.Order.Sessions) { %>
            <li><button type="button" onclick="removeSession(<%= orderSession.Id %>)"><%: LanguageManager.GetText("OrderCart", "RemoveSession") %>: <%: orderSession.Session.FilmTitle.GetTranslation(!LanguageManager.UseAltLang) %></button>
                <% foreach (var concession in orderSession.Concessions) { %>
                <button type="button" onclick="removeConcession('<%: concession.ItemId %>', '<%= concession.RecognitionId %>')"><%: LanguageManager.GetText("OrderCart", "RemoveConcession") %>: <%: concession.GetDisplayDescription().GetTranslation(!LanguageManager.UseAltLang) %></button>
                <% } %></li>
            <% } %>
        </ul>
        <% } %>

        <button id="ibtnAddShow" runat="server" type="submit"><%: LanguageManager.GetText("OrderCart", "AddShow") %></button>
        <button id="ibtnCancelOrder" runat="server" type="submit"><%: LanguageManager.GetText("OrderCart", "CancelOrder") %></button>
        <button id="ibtnCheckout" runat="server" type="submit"><%: LanguageManager.GetText("OrderCart", "Checkout") %></button>
    </form>
    <script>
        // Sessions and concessions are taken out through the order API, then the page is shown anew.
        function postOrder(action, body, onReply) {
            var request = new XMLHttpRequest();
            request.open('POST', '<%= ResolveUrl("~/Api/Order/") %>' + action + '/');
            request.setRequestHeader('Content-Type', 'application/json');
            request.onload = function () { onReply(JSON.parse(request.responseText)); };
            request.send(JSON.stringify(body));
        }
        function removeSession(orderSessionId) {
            postOrder('RemoveSession', { orderSessionId: orderSessionId }, function (reply) { window.location.href = reply.response; });
        }
        function removeConcession(concessionId, recognitionId) {
            postOrder('RemoveConcession', { concessionId: concessionId, recognitionId: recognitionId }, function () { window.location.reload(); });
        }
    </script>
</body>
</html>
