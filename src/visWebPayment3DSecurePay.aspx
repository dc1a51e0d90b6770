<%@ Page Language="C#" AutoEventWireup="false" EnableViewState="false" EnableViewStateMac="false" Inherits="norraNix.visWebPayment3DSecurePay" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>Processing your payment</title>
</head>
<body>
    <form id="frmWebPayment3DSecurePay" runat="server">
        <input id="visLang" type="hidden" runat="server" />
        <input id="visAmountCents" type="hidden" runat="server" />
        <input id="visBookingNo" type="hidden" runat="server" />
        <input id="visCinemaID" type="hidden" runat="server" />
        <input id="visName" type="hidden" runat="server" />
        <input id="visEmail" type="hidden" runat="server" />
        <input id="visPhone" type="hidden" runat="server" />
        <input id="visMobileMake" type="hidden" runat="server" />
        <input id="visMobileModel" type="hidden" runat="server" />
        <input id="visUserID" type="hidden" runat="server" />
        <input id="visSessionID" type="hidden" runat="server" />
        <input id="visBankService" type="hidden" runat="server" />
        <input id="visCardType" type="hidden" runat="server" />
        <input id="visSendSMS" type="hidden" runat="server" />
        <input id="visLoyaltyCard" type="hidden" runat="server" />
        <input id="visWebPay" type="hidden" runat="server" />
    </form>
</body>
</html>
