<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.SelectSeatsDialog" %>
<%@ Import Namespace="Vista.Web.Language" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><%: LanguageManager.GetText("SelectSeatsDialog", "Title") %></title>
    <style>
        .seat { width: 2em; } .seat.taken, .seat.unavailable { background: #999; } .seat.chosen { background: #3a3; color: #fff; }
    </style>
</head>
<body>
    <form id="frmSelectSeats" runat="server">
        <asp:ScriptManager runat="server" EnablePartialRendering="false" />
        <h1><%: CinemaName %></h1>
        <it:CountdownControl ID="countdownTimer" runat="server" />
        <ul class="order-sessions">
            <asp:Repeater ID="rptSessions" runat="server">
                <ItemTemplate>
                    <li><%# HttpUtility.HtmlEncode(Eval("FilmTitle")) %> <%# Eval("ShowTime", "{0:yyyy-MM-dd HH:mm}") %>
                        <asp:Button runat="server" Text='<%# LanguageManager.GetText("SelectSeatsDialog", "ChangeSession") %>' CommandArgument='<%# Eval("SessionId") %>' OnCommand="ChangeSessionCommand" /></li>
                </ItemTemplate>
            </asp:Repeater>
        </ul>
        <% if (!string.IsNullOrEmpty(ErrorMessage)) { %><p class="error"><%: ErrorMessage %></p><% } %>
        <div id="divSeatMap" runat="server" class="seat-map">
            <vis:SeatingControl ID="objSeatPlan" runat="server" />
        </div>
        <button id="ibtnNext" runat="server" type="submit"><%: LanguageManager.GetText("SelectSeatsDialog", "Done") %></button>
        <input id="txtSeatInfo" type="hidden" runat="server" />
        <input id="txtDateOrderChanged" type="hidden" runat="server" />
    </form>
</body>
</html>
