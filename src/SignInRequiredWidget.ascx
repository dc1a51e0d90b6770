<%@ Control Language="C#" AutoEventWireup="false" Inherits="norraNix.SignInRequiredWidget" %>
<asp:Panel ID="signinRequiredPanel" runat="server" CssClass="signin-required-widget">
    <h2><asp:Label ID="lblWidgetTitle" runat="server" /></h2>
    <h3><asp:Label ID="lblWidgetSubtitle" runat="server" /></h3>
    <p><asp:Label ID="lblWidgetBlurb" runat="server" /></p>
    <ul id="ulSignInErrors" runat="server" visible="false"><li><asp:Label ID="lblSignInErrors" runat="server" /></li></ul>
    <label><%: Model.Fields["Username"].LabelText %> <input name="username" type="text" value="<%: Model.Username %>" /></label>
    <label><%: Model.Fields["Password"].LabelText %> <input name="password" type="password" /></label>
    <asp:Button ID="signInButton" runat="server" />
    <asp:HyperLink ID="forgotPasswordLink" runat="server" />
    <asp:HyperLink ID="signUpLink" runat="server" />
</asp:Panel>
