<%@ Control Language="C#" AutoEventWireup="false" Inherits="norraNix.SignedInWidget" %>
<div class="signedin-widget">
    <h2><asp:Label ID="widgetTitleLabel" runat="server" /></h2>
    <p><asp:Label ID="widgetBlurbLabel" runat="server" /></p>
    <label id="usernameLabel" runat="server"></label>
    <asp:TextBox ID="usernameTextBox" runat="server" ReadOnly="true" />
    <asp:LinkButton ID="switchUserButton" runat="server" />
</div>
