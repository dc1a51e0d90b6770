<%@ Control Language="C#" AutoEventWireup="false" Inherits="norraNix.Controls.VoucherControl" %>
<%@ Import Namespace="Vista.Web.Language" %>
<fieldset id="voucher" class="ticket-category">
    <legend><%: LanguageManager.GetText("visSelectTickets", "Vouchers") %>
        <a href="visTicketContents.aspx?visMode=voucherentry&amp;visLang=<%= IsPrimaryLanguage ? "1" : "2" %>" target="_blank">?</a></legend>
    <ul class="ordered-vouchers">
        <% foreach (var ticket in OrderedVouchersTickets ?? new Vista.Connect.Ticket[0]) { %>
        <li><%: ticket.VoucherBarcode %> - <%: ticket.GetDisplayDescription().GetTranslation(IsPrimaryLanguage) %>
            <button type="button" onclick="removeVoucher('<%: ticket.VoucherBarcode %>')"><%: LanguageManager.GetText("visSelectTickets", "RemoveVoucher") %></button></li>
        <% } %>
    </ul>
    <label><%: LanguageManager.GetText("visSelectTickets", "VoucherNumber") %> <input id="voucherBarcode" type="text" /></label>
    <span id="voucherPINRow" style="display: none"><label><%: LanguageManager.GetText("visSelectTickets", "VoucherPIN") %> <input id="voucherPIN" type="password" /></label></span>
    <button type="button" onclick="addVoucher()"><%: LanguageManager.GetText("visSelectTickets", "AddVoucher") %></button>
    <p id="voucherError" class="error"></p>
</fieldset>
