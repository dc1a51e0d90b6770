<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.visSelectTickets" %>
<%@ Register TagPrefix="uc" TagName="SessionOverview" Src="~/Controls/SessionOverview.ascx" %>
<%@ Register TagPrefix="uc" TagName="SignInRequiredWidget" Src="~/SignInRequiredWidget.ascx" %>
<%@ Register TagPrefix="uc" TagName="SignInWidget" Src="~/SignInWidget.ascx" %>
<%@ Register TagPrefix="uc" TagName="SignedInWidget" Src="~/SignedInWidget.ascx" %>
<%@ Import Namespace="Vista.Web.Language" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><%: LanguageManager.GetText("visSelectTickets", "Title") %></title>
</head>
<body>
    <form id="frmSelectTickets" runat="server">
        <it:BreadcrumbControl ID="BreadcrumbControl" runat="server" />
        <it:CountdownControl ID="countdownTimer" runat="server" Visible="false" />
        <uc:SessionOverview ID="SessionOverviewControl" runat="server" />
        <uc:SignInRequiredWidget ID="SignInRequriedWidget" runat="server" />
        <uc:SignInWidget ID="SignInWidget" runat="server" />
        <uc:SignedInWidget ID="SignedInWidget" runat="server" />

        <asp:Panel ID="SelectTicketsPanel" runat="server" CssClass="select-tickets">
            <noscript><asp:Literal ID="txtNoScriptWarning" runat="server" /></noscript>
            <% if (OrderTicketsValidationFailed) { %><p class="error"><%: OrderTicketsValidationMessage %></p><% } %>
            <% if (CookiesAreNotEnabled) { %><p class="error"><%: CookiesAreNotEnabledMessage %></p><% } %>

            <% foreach (var tab in CategoryTabs) { %>
            <fieldset id="<%= GetTicketCategoryHtmlId(tab.Key) %>" class="ticket-category">
                <legend><%: GetTicketCategoryDisplayName(tab.Key) %></legend>
                <table>
                    <% foreach (var ticketType in tab) { %>
                    <tr>
                        <td class="ticket-name"><%: IsPrimaryLanguage ? ticketType.Description : ticketType.DescriptionAlt %>
                            <% if (ticketType.IsPackageTicket) { %><a href="visTicketContents.aspx?visCinId=<%: CurrentSession.CinemaId %>&amp;visSessId=<%: CurrentSession.SessionId %>&amp;visTickId=<%: ticketType.TicketTypeCode %>&amp;visLang=<%= IsPrimaryLanguage ? "1" : "2" %>" target="_blank"><%: LanguageManager.GetText("visSelectTickets", "PackageContents") %></a><% } %></td>
                        <td class="ticket-price"><%: Formatter.FormatCurrency(GetTicketPriceInCents(ticketType), true, null, true) %> <small><%: GetTicketFeeForDisplay(ticketType) %></small></td>
                        <td><input type="number" min="0" max="<%= MaxTicketsPerTransaction %>" value="<%= GetSelectedTicketQuantity(ticketType) %>"
                                   name="ticket-<%: ticketType.TicketTypeCode %>;rid-<%: ticketType.LoyaltyRecognitionId %>;seq-<%= ticketType.LoyaltyRecognitionSequenceNumber %>" /></td>
                    </tr>
                    <% } %>
                </table>
            </fieldset>
            <% } %>

            <% if (HasThirdPartyMemberTickets) { %><%= RenderThirdPartyMemberTicketsControl() %><% } %>
            <% if (HasOnlineVoucherIntegration) { %><%= RenderVoucherControl() %><% } %>

            <button id="ibtnOrderTickets" runat="server" type="submit"><%: LanguageManager.GetText("visSelectTickets", "Next") %></button>
        </asp:Panel>

        <it:CartControl ID="cart" runat="server" />

        <div style="display: none">
            <asp:TextBox ID="txtCinemaId" runat="server" />
            <asp:TextBox ID="txtSessionId" runat="server" />
            <asp:TextBox ID="txtMovieRating" runat="server" />
            <asp:TextBox ID="txtCinemaName" runat="server" />
            <asp:TextBox ID="txtMovieName" runat="server" />
            <asp:TextBox ID="txtSessionDateTime" runat="server" />
        </div>
        <input id="txtTechnicalDetails" type="hidden" runat="server" />
        <input id="txtDoNotRehydrate" type="hidden" runat="server" />
        <input id="txtAllocatedSeating" type="hidden" runat="server" />
        <input id="txtForceSeatSelection" type="hidden" runat="server" />
        <input id="txtEnableManualSeatSelection" type="hidden" runat="server" />
        <input id="txtHideAllVoucherRows" type="hidden" runat="server" />
        <input id="txtEnableConcessionSales" type="hidden" runat="server" />
        <input id="txtVoucherSubmit" type="hidden" runat="server" />
        <input id="txtVoucherPINSubmit" type="hidden" runat="server" />
        <input id="txtDateOrderChanged" type="hidden" runat="server" />
        <input id="txtCancelOrder" type="hidden" runat="server" />
    </form>
    <script>
        // Vouchers go to the page's own AJAX operations; the page is then reloaded to show the order.
        // The JSON goes as text/plain: Mono's ScriptModule takes every JSON post to a page for a page method.
        function postVoucher(url, body, onReply) {
            var request = new XMLHttpRequest();
            request.open('POST', url);
            request.setRequestHeader('Content-Type', 'text/plain');
            request.onload = function () { onReply(JSON.parse(request.responseText)); };
            request.send(JSON.stringify(body));
        }
        function addVoucher() {
            var barcode = document.getElementById('voucherBarcode').value, pin = document.getElementById('voucherPIN').value;
            postVoucher('<%= ResolveUrl(GetAjaxMethodUrl("AddVoucherTicket")) %>', { voucherBarcode: barcode, voucherPIN: pin }, function (reply) {
                if (reply.response.isValid) { window.location.reload(); return; }
                document.getElementById('voucherError').textContent = reply.response.errorMessage || '';
                if (reply.response.voucherRequiresPIN) { document.getElementById('voucherPINRow').style.display = ''; }
            });
        }
        // Member card tickets: the card is checked with its provider through the order API, then
        // the approved tickets are added (or all the card's tickets removed) and the page reloaded.
        function memberTicket(button) {
            var row = button.closest('tr');
            return { CinemaId: '<%= CurrentSession == null ? "" : CurrentSession.CinemaId %>', SessionId: <%= CurrentSession == null ? "0" : CurrentSession.SessionId %>,
                TicketTypeCode: row.getAttribute('data-ticket-type'), MemberCardNumber: row.querySelector('.member-card').value,
                Quantity: +row.querySelector('.member-quantity').value };
        }
        function postOrder(action, body, onReply) {
            var request = new XMLHttpRequest();
            request.open('POST', '<%= ResolveUrl("~/Api/Order/") %>' + action + '/');
            request.setRequestHeader('Content-Type', 'application/json');
            request.onload = function () { onReply(request.status === 200 ? JSON.parse(request.responseText) : null); };
            request.send(JSON.stringify({ memberTicket: body }));
        }
        function addMemberTicket(button) {
            var ticket = memberTicket(button), message = document.getElementById('memberTicketMessage');
            message.textContent = ticket.MemberCardNumber ? '' : message.getAttribute('data-card-required');
            if (!ticket.MemberCardNumber || !button.closest('tr').querySelector('.member-quantity').reportValidity()) return;
            postOrder('GetMemberTicketApproval', ticket, function (approval) {
                if (!approval || !approval.IsApproved) { message.textContent = (approval && approval.MemberProviderMessage) || ''; return; }
                // A partial approval's message is shown again after the reload.
                postOrder('AddMemberTicket', ticket, function () { sessionStorage.setItem('memberTicketMessage', approval.IsPartialApproval ? approval.MemberProviderMessage : ''); window.location.reload(); });
            });
        }
        if (document.getElementById('memberTicketMessage')) {
            document.getElementById('memberTicketMessage').textContent = sessionStorage.getItem('memberTicketMessage') || '';
            sessionStorage.removeItem('memberTicketMessage');
        }
        function removeMemberTicket(button) {
            postOrder('RemoveMemberTicket', memberTicket(button), function () { window.location.reload(); });
        }
        function removeVoucher(barcode) {
            postVoucher('<%= ResolveUrl(GetAjaxMethodUrl("RemoveVoucherTicket")) %>', { voucherBarcode: barcode }, function () { window.location.reload(); });
        }
    </script>
</body>
</html>
