<%@ Control Language="C#" AutoEventWireup="false" Inherits="norraNix.visOrderSummary" %>
<div class="order-summary">
    <h2><asp:Label ID="lblOrderHeader" runat="server" /></h2>
    <p class="error"><asp:Label ID="lblError" runat="server" /></p>
    <div id="showSummary">
        <p><asp:Label ID="lblCinema" runat="server" /> <asp:Label ID="txtCinemaDetails" runat="server" /></p>
        <p><asp:Label ID="lblShows" runat="server" /></p>
        <asp:Repeater ID="rptShowtimeList" runat="server">
            <ItemTemplate>
                <div id="divCartSession" runat="server" class="cart-session">
                    <p><asp:Label ID="lblMovie" runat="server" /><br />
                        <asp:Label ID="lblScreen" runat="server" /><br />
                        <asp:Label ID="lblShowtime" runat="server" /></p>
                    <p><asp:ImageButton ID="ibtnModifyTickets" runat="server" ImageUrl='<%# "../images/" + (CurrentLanguage == "2" ? "Lang2/" : "") + "ChangeTickets.gif" %>' />
                        <asp:ImageButton ID="ibtnModifyConcs" runat="server" ImageUrl='<%# "../images/" + (CurrentLanguage == "2" ? "Lang2/" : "") + "SelectConcessions.gif" %>' />
                        <asp:ImageButton ID="ibtnDelete" runat="server" ImageUrl='<%# "../images/" + (CurrentLanguage == "2" ? "Lang2/" : "") + "RemoveShow.gif" %>' /></p>
                    <asp:Repeater ID="rptItemList" runat="server">
                        <HeaderTemplate><table class="cart-items"></HeaderTemplate>
                        <ItemTemplate>
                            <tr><td><asp:Label ID="txtItemDesc" runat="server" /> <asp:Label ID="txtItemMisc" runat="server" /></td>
                                <td><asp:Label ID="txtItemPrice" runat="server" /></td>
                                <td><asp:Label ID="txtItemPoints" runat="server" /></td></tr>
                        </ItemTemplate>
                        <FooterTemplate>
                            <tr class="subtotal"><td><asp:Label ID="lblItemSubtotal" runat="server" /></td>
                                <td><asp:Label ID="txtItemSubtotalDetails" runat="server" /></td>
                                <td><asp:Label ID="txtItemPointsSubtotalDetails" runat="server" /></td></tr>
                            </table>
                        </FooterTemplate>
                    </asp:Repeater>
                </div>
            </ItemTemplate>
        </asp:Repeater>
    </div>
    <table id="totals" class="cart-totals">
        <tr id="rowBkFee"><td><asp:Label ID="lblBookingFee" runat="server" /></td><td><asp:Label ID="txtBookingFeeDetails" runat="server" /></td></tr>
        <tr><td><asp:Label ID="lblGrandTotal" runat="server" /></td>
            <td><asp:Label ID="txtGrandTotalDetails" runat="server" /> <asp:Label ID="txtGrandTotalPointsDetails" runat="server" /></td></tr>
        <tr><td colspan="2"><asp:Label ID="lblTotalTax" runat="server" /></td></tr>
    </table>
    <p id="cartlinks"><asp:ImageButton ID="ibtnAddSession" runat="server" /> <asp:ImageButton ID="ibtnCancel" runat="server" /></p>
</div>
