<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.visTicketContents" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><asp:Literal ID="PageTitle" runat="server" /></title>
</head>
<body>
    <form id="Form1" runat="server">
        <asp:Table ID="tblTicketInfo" runat="server" CssClass="ticket-info" />
    </form>
</body>
</html>
