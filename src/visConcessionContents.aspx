<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.visConcessionContents" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><asp:Literal ID="PageTitle" runat="server" /></title>
</head>
<body>
    <form id="Form1" runat="server">
        <asp:Table ID="tblConcessionInfo" runat="server" CssClass="concession-info" />
    </form>
</body>
</html>
