<%@ Control Language="C#" AutoEventWireup="false" Inherits="norraNix.Controls.ThirdPartyMemberTicketsControl" %>
<%@ Import Namespace="Vista.Web.Language" %>
<fieldset id="thirdparty" class="ticket-category">
    <legend><%: LanguageManager.GetText("visSelectTickets", "MemberCardTickets") %></legend>
    <table>
        <% foreach (var ticketType in ThirdPartyMemberTickets) { var ordered = GetTicketInOrderForTicketType(ticketType); %>
        <tr class="member-ticket" data-ticket-type="<%: ticketType.TicketTypeCode %>" data-provider="<%: ticketType.ThirdPartyMembershipName %>">
            <td><%: IsPrimaryLanguage ? ticketType.Description : ticketType.DescriptionAlt %></td>
            <td><%: Formatter.FormatCurrency(ticketType.PriceInCents, true, null, true) %></td>
            <td><input type="text" class="member-card" value="<%: GetDefaultCardNumberForTicketType(ticketType, ordered) %>" /></td>
            <td><input type="number" class="member-quantity" min="1" value="1" required />
                <button type="button" onclick="addMemberTicket(this)"><%: LanguageManager.GetText("visSelectTickets", "AddMemberTicket") %></button></td>
            <td><%= ordered == null ? 0 : ordered.Quantity %>
                <% if (ordered != null) { %>(<%: Formatter.FormatCurrency(GetTicketPriceInCents(ordered), true, null, true) %>)
                <button type="button" onclick="removeMemberTicket(this)"><%: LanguageManager.GetText("visSelectTickets", "RemoveMemberTicket") %></button><% } %></td>
        </tr>
        <% } %>
    </table>
    <p id="memberTicketMessage" class="error" data-card-required="<%: InternetTicketing.Infrastructure.Localisation.SelectTickets.ThirdPartyMemberTicketCardNumberRequired %>"></p>
</fieldset>
