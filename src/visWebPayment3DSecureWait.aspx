<%@ Page Language="C#" AutoEventWireup="false" EnableViewState="false" Inherits="norraNix.visWebPayment3DSecureWait" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>Processing your payment</title>
</head>
<body>
    <form id="frmWebPayment3DSecureWait" runat="server">
        <p>Processing your payment, please wait.</p>
        <img name="imgProcessing" src="Processing.gif" alt="" />
        <input id="MD" type="hidden" runat="server" />
        <input id="PaRes" type="hidden" runat="server" />
        <input id="DR" type="hidden" runat="server" />
        <asp:PlaceHolder ID="plhRequestFields" runat="server" />
    </form>
</body>
</html>
