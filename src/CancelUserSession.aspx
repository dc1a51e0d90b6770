<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.CancelUserSession" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>Order cancelled</title>
</head>
<body>
    <form id="form1" runat="server"></form>
</body>
</html>
