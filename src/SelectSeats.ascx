<%@ Control Language="C#" AutoEventWireup="false" Inherits="norraNix.SelectSeats" %>
<%@ Register TagPrefix="nn" Namespace="norraNix.Controls" Assembly="norraNix" %>
<asp:Panel ID="pnlUserMessage" runat="server" Visible="false">
    <asp:Literal ID="litOnRequestMessage" runat="server" />
    <asp:Repeater ID="rptCommonMessageListings" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlWebSeating" runat="server">
    <nn:BasicHtmlPlaceHolder ID="pPlaPremiumFormat" runat="server" />
    <nn:BasicHtmlPlaceHolder ID="pPlaStandardFormat" runat="server" />
    <input id="hdnSelectSeat" type="hidden" runat="server" />
</asp:Panel>
<asp:Panel ID="pnlNoSeats" runat="server" Visible="false" />
