<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.visPaymentError" %>
<%@ Import Namespace="Vista.Web.Language" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><%: LanguageManager.GetText("visPaymentError", "Title") %></title>
</head>
<body>
    <form id="frmPaymentError" runat="server">
        <div class="payment-error">
            <p class="error"><asp:Label ID="lblError" runat="server" /></p>
            <div id="divBankDisplayData" runat="server"></div>
            <button id="ibtnTryAgain" runat="server" type="submit"><%: LanguageManager.GetText("visPaymentError", "TryAgain") %></button>
            <button id="ibtnCancel" runat="server" type="submit"><%: LanguageManager.GetText("visPaymentError", "Cancel") %></button>
        </div>
    </form>
</body>
</html>
