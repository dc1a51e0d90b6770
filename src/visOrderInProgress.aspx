<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.visOrderInProgress" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <meta charset="utf-8" />
    <title><asp:Literal ID="PageTitle" runat="server" /></title>
</head>
<body>
    <form id="frmOrderInProgress" runat="server">
        <div class="order-in-progress">
            <h1><asp:Label ID="lblOrderInProgress" runat="server" /></h1>
            <p><asp:Label ID="lblLastUpdateLabel" runat="server" /> <asp:Label ID="lblLastUpdateData" runat="server" /></p>
            <p><asp:Label ID="lblSessionLabel" runat="server" /><br /><asp:Label ID="lblSessionData" runat="server" /></p>
            <p><asp:Label ID="lblMessage1" runat="server" /></p>
            <p><asp:Label ID="lblMessage2" runat="server" /></p>
            <asp:ImageButton ID="ibtnCancel" runat="server" />
            <asp:ImageButton ID="ibtnContinue" runat="server" />
        </div>
    </form>
</body>
</html>
