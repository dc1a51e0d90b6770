<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.visError" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>Error</title>
</head>
<body>
    <form id="form1" runat="server">
        <div class="error-page">
            <h1 id="sorry_label" runat="server"></h1>
            <p id="lblError" runat="server"></p>
            <button id="ibtnBack" runat="server" type="submit"><span id="back_inner" runat="server"></span></button>
            <input id="TechnicalDetails" type="hidden" runat="server" />
        </div>
    </form>
</body>
</html>
