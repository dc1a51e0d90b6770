<%@ Control Language="C#" AutoEventWireup="false" Inherits="norraNix.SignInWidget" %>
<div class="signin-widget">
    <h2><asp:Label ID="widgetTitleLabel" runat="server" /></h2>
    <p><asp:Label ID="widgetBlurbLabel" runat="server" /></p>
    <asp:HyperLink ID="signInTogglerLink" runat="server" onclick="this.nextElementSibling.style.display = 'block'; return false;" />
    <asp:Panel ID="signInFormContainer" runat="server">
        <div>
            <ul id="signInErrorsList" runat="server" visible="false"><li><asp:Label ID="signInError" runat="server" /></li></ul>
            <label><%: Model.Fields["Username"].LabelText %> <input name="username" type="<%= Model.Fields["Username"].IsEmail ? "email" : "text" %>" value="<%: Model.Username %>" /></label>
            <label><%: Model.Fields["Password"].LabelText %> <input name="password" type="password" /></label>
            <asp:Button ID="signInButton" runat="server" formnovalidate="formnovalidate" />
            <asp:HyperLink ID="forgotPasswordLink" runat="server" />
            <asp:HyperLink ID="signUpLink" runat="server" />
        </div>
    </asp:Panel>
</div>
