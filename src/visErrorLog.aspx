<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.visErrorLog" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><asp:Literal ID="PageTitle" runat="server" /></title>
</head>
<body>
    <form id="Form1" runat="server">
        <h1><asp:Label ID="lblErrorLogTitle" runat="server" Text="Error log" /></h1>
        <p>
            <asp:Label ID="lblErrorLogType" runat="server" Text="Error type" AssociatedControlID="ddlErrorLogType" /> <asp:DropDownList ID="ddlErrorLogType" runat="server" />
            <asp:Label ID="lblErrorLogClass" runat="server" Text="Error class" AssociatedControlID="ddlErrorLogClass" /> <asp:DropDownList ID="ddlErrorLogClass" runat="server" />
            <asp:Label ID="lblNumDisplay" runat="server" Text="Number to display" AssociatedControlID="ddlNumDisplay" /> <asp:DropDownList ID="ddlNumDisplay" runat="server" />
            <asp:Button ID="btnGetErrors" runat="server" Text="Get errors" />
        </p>
        <asp:Table ID="tblErrorLog" runat="server" CssClass="error-log" />
    </form>
</body>
</html>
