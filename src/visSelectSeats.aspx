<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.visSelectSeats" %>
<%@ Register TagPrefix="uc" TagName="SessionOverview" Src="~/Controls/SessionOverview.ascx" %>
<%@ Register TagPrefix="uc" TagName="SignInRequiredWidget" Src="~/SignInRequiredWidget.ascx" %>
<%@ Register TagPrefix="uc" TagName="SignInWidget" Src="~/SignInWidget.ascx" %>
<%@ Register TagPrefix="uc" TagName="SignedInWidget" Src="~/SignedInWidget.ascx" %>
<%@ Import Namespace="Vista.Web.Language" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><%: LanguageManager.GetText("visSelectSeats", "Title") %></title>
    <style>
        .seat { width: 2em; } .seat.taken, .seat.unavailable { background: #999; } .seat.chosen { background: #3a3; color: #fff; }
        .seat.sofa { border-color: #a60; }
    </style>
</head>
<body>
    <form id="frmSelectSeats" runat="server">
        <it:BreadcrumbControl ID="breadcrumbControl" runat="server" />
        <it:CountdownControl ID="countdownTimer" runat="server" />
        <uc:SessionOverview ID="SessionOverviewControl" runat="server" />
        <uc:SignInRequiredWidget ID="SignInRequriedWidget" runat="server" />

        <asp:Panel ID="SelectSeatsPanel" runat="server" CssClass="select-seats">
            <uc:SignInWidget ID="SignInWidget" runat="server" />
            <uc:SignedInWidget ID="SignedInWidget" runat="server" />
            <% if (!string.IsNullOrEmpty(ErrorMessage)) { %><p class="error"><%: ErrorMessage %></p><% } %>
            <div id="divSeatMap" runat="server" class="seat-map">
                <p class="screen"><%: LanguageManager.GetText("visSelectSeats", "Screen") %></p>
                <vis:SeatingControl ID="objSeatPlan" runat="server" />
            </div>
            <% if (!HideAllSeatViews) { %>
            <button id="ibtnNext" runat="server" type="submit"><%: LanguageManager.GetText("visSelectSeats", "Next") %></button>
            <% } %>
        </asp:Panel>

        <it:CartControl ID="cartControl" runat="server" />

        <input id="txtSeatInfo" type="hidden" runat="server" />
        <input id="txtDateOrderChanged" type="hidden" runat="server" />
        <input id="txtSeatSelectionTemp" type="hidden" runat="server" />
        <input id="txtSeatFirstSeatCount" type="hidden" runat="server" />
    </form>
</body>
</html>
