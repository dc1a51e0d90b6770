<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.visConfirmation" %>
<%@ Import Namespace="Vista.Web.Language" %>
<%@ Import Namespace="System.Linq" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><%: LanguageManager.GetText("visConfirmation", "Title") %></title>
</head>
<body>
    <form id="Form1" runat="server">
        <it:BreadcrumbControl ID="BreadcrumbControl" runat="server" />
        <div class="confirmation">
            <% if (HasErrors || Order == null) { %>
            <p class="error"><%: LanguageManager.GetText("visConfirmation", "Error") %></p>
            <% } else { var primary = IsPrimaryLanguage; %>
            <h1><%: LanguageManager.GetText("visConfirmation", "Thanks") %></h1>
            <% if (IsDisplayingBookingNumber) { %><p class="booking-number"><%: LanguageManager.GetText("visConfirmation", "BookingNumber") %> <strong><%: Order.BookingNumber %></strong></p><% } %>
            <p class="cinema"><%: Cinema.Name.GetTranslation(primary) %></p>
            <% foreach (var orderSession in Order.Sessions) { %>
            <div class="confirmation-session">
                <h2><%: orderSession.Session.FilmTitle.GetTranslation(primary) %></h2>
                <p><%: FormattingService.FormatDate(orderSession.Session.Showtime) %> <%: FormattingService.FormatTime(orderSession.Session.Showtime) %>, <%: GetFullLocationForSession(orderSession) %></p>
                <ul>
                    <% foreach (var ticket in GetGroupedTicketListForDisplay(orderSession.Tickets)) { %>
                    <li class="confirmation-ticket"><%= ticket.Quantity %> x <%: ticket.GetDisplayDescription().GetTranslation(primary) %> <%: FormattingService.FormatCurrency(GetTicketPriceInCents(ticket), true, null, true) %> <small><%: GetTicketFeeForDisplay(ticket) %></small></li>
                    <% } %>
                    <% if (orderSession.Tickets.Any(t => t.Seats.Any())) { %><li class="confirmation-seats"><%: string.Join(", ", orderSession.Tickets.SelectMany(t => t.Seats)) %></li><% } %>
                    <% foreach (var concession in orderSession.Concessions) { %>
                    <li class="confirmation-concession"><%= concession.Quantity %> x <%: concession.GetDisplayDescription().GetTranslation(primary) %> <%: FormattingService.FormatCurrency((long)concession.Quantity * concession.PriceInCents, true, null, true) %></li>
                    <% } %>
                </ul>
                <p class="subtotal"><%: FormattingService.FormatCurrency(GetOrderSessionSubtotal(orderSession), true, null, true) %></p>
            </div>
            <% } %>
            <% if (Order.IsOnlineShopOrder) { %>
            <ul class="confirmation-gift-store">
                <% foreach (var item in Order.GiftStoreConcessions) { var delivery = Order.Deliveries.FirstOrDefault(d => d.Code == item.DeliveryCode); %>
                <li><%= item.Quantity %> x <%: item.GetDisplayDescription().GetTranslation(primary) %> <%: FormattingService.FormatCurrency((long)item.Quantity * item.PriceInCents, true, null, true) %> <span class="delivery-method"><%: GetDeliveryMethodNameForConcession(item) %></span><% if (item.IsGift && delivery != null) { %>
                    <span class="gift"><%: LanguageManager.GetText("Cart", "GiftFor") %> <%: delivery.DeliveryAddress.Name %> &lt;<%: delivery.DeliveryAddress.Email %>&gt;</span><% } %></li>
                <% } %>
            </ul>
            <% if (Order.FreightValueInCents > 0) { %><p class="delivery"><%: LanguageManager.GetText("Cart", "Delivery") %> <%: FormattingService.FormatCurrency(Order.FreightValueInCents, true, null, true) %></p><% } %>
            <% if (HasShippedItems) { %><p class="items-posted"><%: LanguageManager.GetText("visConfirmation", "ItemsPosted") %></p><% } %>
            <% if (HasElectronicallyDeliveredItems) { %><p class="items-emailed"><%: LanguageManager.GetText("visConfirmation", "ItemsEmailed") %></p><% } %>
            <% } else { %>
            <p class="booking-fee"><%: LanguageManager.GetText("Cart", "BookingFee") %> <%: FormattingService.FormatCurrency(Order.BookingFeeInCents, true, null, true) %></p>
            <% } %>
            <p class="total"><%: LanguageManager.GetText("Cart", "Total") %> <%: FormattingService.FormatCurrency(Order.TotalPrice, true, null, true) %></p>
            <% if (HasSentEmailConfirmation) { %><p class="email-sent"><%: LanguageManager.GetText("visConfirmation", "EmailSent") %></p><% } %>
            <% if (HasEmailConfirmationFailed) { %><p class="error"><%: LanguageManager.GetText("visConfirmation", "EmailFailed") %></p><% } %>
            <% if (HasSentSmsConfirmation) { %><p class="sms-sent"><%: LanguageManager.GetText("visConfirmation", "SmsSent") %></p><% } %>
            <% if (HasSmsConfirmationFailed) { %><p class="error"><%: LanguageManager.GetText("visConfirmation", "SmsFailed") %></p><% } %>
            <% if (IsShowingLoyaltyPointsAccrual) { %><p class="points"><%: LanguageManager.GetText("visConfirmation", "PointsEarned") %> <%: LoyaltyPointsBalance.PointsEarned %></p><% } %>
            <% if (IsPrintAtHomeEnabled && !Order.IsOnlineShopOrder) { %><p><a href="<%: PrintAtHomePdfUrl %>"><%: LanguageManager.GetText("visConfirmation", "PrintAtHome") %></a></p><% } %>
            <% } %>
        </div>
        <input id="cinemaid" type="hidden" runat="server" />
        <input id="transno" type="hidden" runat="server" />
        <input id="txtCinemaName" type="hidden" runat="server" />
        <input id="txtSessionTime" type="hidden" runat="server" />
        <input id="txtMovieName" type="hidden" runat="server" />
        <input id="txtSessionDate" type="hidden" runat="server" />
        <input id="txtBookingFee" type="hidden" runat="server" />
        <input id="txtOrderTotal" type="hidden" runat="server" />
        <input id="txtTicketInfo" type="hidden" runat="server" />
        <input id="txtConcessionInfo" type="hidden" runat="server" />
        <input id="txtOrderId" type="hidden" runat="server" />
        <input id="txtBookingNo" type="hidden" runat="server" />
        <input id="txtBookingId" type="hidden" runat="server" />
        <input id="txtPickupComments" type="hidden" runat="server" />
        <input id="txtCustomerName" type="hidden" runat="server" />
        <input id="txtTicketVoucherSet" type="hidden" runat="server" />
        <input id="txtEmail" type="hidden" runat="server" />
        <input id="txtPrintAtHome" type="hidden" runat="server" />
        <input id="txtCinEmailDisplayName" type="hidden" runat="server" />
        <input id="txtCinEmailFromAddress" type="hidden" runat="server" />
        <input id="txtSMSSuccess" type="hidden" runat="server" />
        <input id="txtCinEmailCopyAddress" type="hidden" runat="server" />
        <input id="txtLtyTimeoutErr" type="hidden" runat="server" />
        <input id="txtLtyBalances" type="hidden" runat="server" />
        <input id="txtEmailSent" type="hidden" runat="server" />
        <input id="txtTransNo" type="hidden" runat="server" />
        <input id="txtCardInVista" type="hidden" runat="server" />
        <input id="txtCinemaID" type="hidden" runat="server" />
    </form>
</body>
</html>
