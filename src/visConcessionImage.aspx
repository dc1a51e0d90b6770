<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.visConcessionImage" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><asp:Literal ID="PageTitle" runat="server" /></title>
</head>
<body>
    <form id="form1" runat="server">
        <div class="concession-image">
            <h1><asp:Label ID="lblConcessionName" runat="server" /></h1>
            <img id="imgItem" runat="server" />
            <p><asp:Label ID="lblConcessionDescription" runat="server" /></p>
            <asp:HyperLink ID="lnkClose" runat="server" NavigateUrl="javascript:window.close();" />
        </div>
    </form>
</body>
</html>
