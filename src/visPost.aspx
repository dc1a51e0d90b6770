<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.visPost" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><asp:Literal ID="PageTitle" runat="server" /></title>
</head>
<body>
    <form id="frmPost" runat="server">
        <input id="cinema" type="hidden" runat="server" />
        <input id="cinemaid" type="hidden" runat="server" />
        <input id="film" type="hidden" runat="server" />
        <input id="sessiondate" type="hidden" runat="server" />
        <input id="sessiontime" type="hidden" runat="server" />
        <input id="bookingno" type="hidden" runat="server" />
        <input id="transno" type="hidden" runat="server" />
        <input id="products" type="hidden" runat="server" />
        <input id="email" type="hidden" runat="server" />
        <input id="cinemaop" type="hidden" runat="server" />
        <input id="txtOrderTotal" type="hidden" runat="server" />
        <input id="txtPrintAtHome" type="hidden" runat="server" />
        <input id="txtCinEmailDisplayName" type="hidden" runat="server" />
        <input id="txtCinEmailFromAddress" type="hidden" runat="server" />
        <input id="txtCinEmailCopyAddress" type="hidden" runat="server" />
        <input id="txtSMSSuccess" type="hidden" runat="server" />
        <input id="txtLtyTimeoutErr" type="hidden" runat="server" />
        <input id="txtLtyBalances" type="hidden" runat="server" />
        <input id="custmobilemake" type="hidden" runat="server" />
        <input id="custmobilemodel" type="hidden" runat="server" />
        <input id="smstext" type="hidden" runat="server" />
        <input id="smsphonenum" type="hidden" runat="server" />
        <input id="smsbookingno" type="hidden" runat="server" />
        <input id="smsmoviename" type="hidden" runat="server" />
        <input id="smssessiontime" type="hidden" runat="server" />
        <input id="smscinemaname" type="hidden" runat="server" />
        <input id="Hidden1" type="hidden" runat="server" />
        <asp:Button ID="btnSubmit" runat="server" Text="Continue" />
    </form>
</body>
</html>
