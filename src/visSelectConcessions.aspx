<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.visSelectConcessions" %>
<%@ Register TagPrefix="uc" TagName="SessionOverview" Src="~/Controls/SessionOverview.ascx" %>
<%@ Register TagPrefix="uc" TagName="SignInWidget" Src="~/SignInWidget.ascx" %>
<%@ Register TagPrefix="uc" TagName="SignedInWidget" Src="~/SignedInWidget.ascx" %>
<%@ Import Namespace="Vista.Web.Language" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><%: LanguageManager.GetText("visSelectConcessions", "Title") %></title>
    <style> .concession-unavailable { color: #999; } .concession-price del { color: #999; } </style>
</head>
<body>
    <form id="frmSelectConcessions" runat="server">
        <it:BreadcrumbControl ID="BreadcrumbControl" runat="server" />
        <it:CountdownControl ID="countdownTimer" runat="server" />
        <uc:SessionOverview ID="SessionOverviewControl" runat="server" />
        <uc:SignInWidget ID="SignInWidget" runat="server" />
        <uc:SignedInWidget ID="SignedInWidget" runat="server" />

        <div class="select-concessions">
            <% if (!string.IsNullOrEmpty(PageData.ErrorMessage)) { %><p class="error"><%: PageData.ErrorMessage %></p><% } %>
            <% var lang = IsPrimaryLanguage ? "1" : "2"; %>

            <% if (PageData.DisplayPromotionHeader) { %>
            <fieldset class="promotion-code">
                <legend><%: LanguageManager.GetText("visSelectConcessions", "PromotionCode") %></legend>
                <input id="txtPromotionCode" type="text" runat="server" />
                <% if (!PageData.PromotionCodeEntered) { %><button type="button" onclick="addPromotionCode()"><%: LanguageManager.GetText("visSelectConcessions", "ApplyPromotionCode") %></button><% } %>
                <span id="promotionCodeMessage" class="error"></span>
            </fieldset>
            <% } %>

            <% if (PageData.DisplayConcessions) { foreach (var tab in PageData.Tabs) { %>
            <fieldset id="<%: tab.Key %>" class="concession-tab">
                <legend><%: tab.Name %></legend>
                <table>
                    <% foreach (var item in tab.Items) { %>
                    <tr class="<%= item.IsUnavailable ? "concession-unavailable" : "concession" %>">
                        <td class="concession-name">
                            <a href="visConcessionImage.aspx?visLang=<%= lang %>&amp;visCinemaId=<%: Server.UrlEncode(cart.Order.CinemaId) %>&amp;visItemCode=<%: Server.UrlEncode(item.Id) %>&amp;visImage=<%: Server.UrlEncode(item.ImageUri ?? "") %>" target="_blank"><%: item.Description %></a>
                            <small><%: item.ExtendedDescription %></small>
                            <% if (item.IsUnavailable) { %><a href="visConcessionContents.aspx?visLang=<%= lang %>" target="_blank"><%: LanguageManager.GetText("visSelectConcessions", "MembersOnly") %></a><% } %>
                        </td>
                        <td class="concession-price">
                            <% if (item.HasPromotionApplied) { %><del><%: item.OriginalDisplayPrice %></del> <%: item.PromotionDisplayPrice %><% } else { %><%: item.OriginalDisplayPrice %><% } %>
                            <% if (item.HasPromotionCodeApplied) { %><small class="promotion"><%: item.PromotionActivationCode %></small><% } %>
                        </td>
                        <td><input type="number" min="0" max="<%= item.MaxQuantity %>" name="<%: item.Key %>" value="<%= item.Quantity %>"<%= item.IsUnavailable ? " disabled" : "" %> /></td>
                    </tr>
                    <% } %>
                </table>
            </fieldset>
            <% } } %>

            <button id="btnConcessionsNext" runat="server" type="submit"><%: LanguageManager.GetText("visSelectConcessions", "Next") %></button>
        </div>

        <it:CartControl ID="cart" runat="server" />
        <input id="txtDateOrderChanged" type="hidden" runat="server" />
        <input id="txtCancelOrder" type="hidden" runat="server" />
    </form>
    <script>
        // The code goes to the page method; a code with promotions reloads the page through a
        // post, so the chosen items keep their quantities and take the promotion prices.
        function addPromotionCode() {
            var request = new XMLHttpRequest();
            request.open('POST', 'visSelectConcessions.aspx/AddPromotionCode');
            request.setRequestHeader('Content-Type', 'application/json; charset=utf-8');
            request.onload = function () {
                var reply = JSON.parse(request.responseText).d;
                if (reply.lastUpdated) { document.getElementById('txtDateOrderChanged').value = reply.lastUpdated; }
                if (reply.promotions.length) { document.getElementById('frmSelectConcessions').submit(); return; }
                document.getElementById('txtPromotionCode').value = '';
                document.getElementById('promotionCodeMessage').textContent = '<%= HttpUtility.JavaScriptStringEncode(LanguageManager.GetText("visSelectConcessions", "PromotionCodeNotFound")) %>';
            };
            request.send(JSON.stringify({ promotionCode: document.getElementById('txtPromotionCode').value }));
        }
    </script>
</body>
</html>
