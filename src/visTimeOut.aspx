<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.visTimeOut" %>
<%@ Import Namespace="Vista.Web.Language" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><%: LanguageManager.GetText("Timeout", "Title") %></title>
</head>
<body>
    <form id="timeoutpage" runat="server">
        <div class="timeout">
            <p><%: TimeoutMessage %></p>
            <button id="btnTimeoutConfirm" runat="server" type="submit"><%: ButtonText %></button>
        </div>
    </form>
</body>
</html>
