<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.visLtyPurchaseRewardConfirmationKiosk" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><asp:Literal ID="PageTitle" runat="server" /></title>
    <script type="text/javascript">
        function HideShowLayer(id) { var e = document.getElementById(id); if (e) e.style.display = e.style.display == 'none' ? 'block' : 'none'; }
        function ReturnControlToKiosk() { window.close(); return false; }
    </script>
</head>
<body>
    <form id="frmLtyRedeemConf" runat="server">
        <div id="divRedeemConf">
            <h1><asp:Label ID="lblRedeemConfTitle" runat="server" /></h1>
            <p><asp:Label ID="lblRedeemConfDetails" runat="server" /></p>
            <table class="redeem-details">
                <tr><td><asp:Label ID="lblItemLabel" runat="server" /></td><td><asp:Label ID="lblItemValue" runat="server" /></td></tr>
                <tr><td><asp:Label ID="lblPointsCodeLabel" runat="server" /></td><td><asp:Label ID="lblPointsCodeValue" runat="server" /></td></tr>
                <tr><td><asp:Label ID="lblRemainingPointsLabel" runat="server" /></td><td><asp:Label ID="lblRemainingPointsValue" runat="server" CssClass="points-balance" /></td></tr>
            </table>
            <p><asp:Label ID="lblPickupLocationDetails" runat="server" /></p>
            <p><asp:Label ID="lblPickupLocationLabel" runat="server" /> <asp:DropDownList ID="ddlCinemas" runat="server" /> <asp:Label ID="lblPickupLocationValue" runat="server" /></p>
            <p><asp:Label ID="lblRewardPickupExpiry" runat="server" /></p>
            <p><asp:Label ID="lblCollectionInstructions" runat="server" /></p>
        </div>
        <div id="divItemRedeemed"><p class="message"><asp:Label ID="lblMessage" runat="server" /></p></div>
        <div id="ProcAnimation" style="display:none"><asp:Image ID="imgProcessing" runat="server" ImageUrl="~/Processing.gif" /></div>
        <div id="divButtons">
            <asp:LinkButton ID="ibtnConfirm" runat="server" /> <asp:LinkButton ID="ibtnCancel" runat="server" />
            <asp:LinkButton ID="ibtnKioskBack" runat="server" /> <asp:LinkButton ID="ibtnKioskCancel" runat="server" />
            <a id="lnkCloseWindow" runat="server" href="javascript:window.close();"></a>
        </div>
        <input type="hidden" id="txtItemGroup" runat="server" /><input type="hidden" id="txtItemClass" runat="server" />
        <input type="hidden" id="txtItemCode" runat="server" /><input type="hidden" id="txtItemName" runat="server" />
        <input type="hidden" id="txtIsCollected" runat="server" /><input type="hidden" id="txtRecogId" runat="server" />
        <input type="hidden" id="txtPointsCost" runat="server" /><input type="hidden" id="txtLimitToComplexId" runat="server" />
        <input type="hidden" id="txtPickupNotes" runat="server" /><input type="hidden" id="txtPickupExpiry" runat="server" />
        <input type="hidden" id="txtDaysToCollectReward" runat="server" /><input type="hidden" id="txtIsKioskMode" runat="server" />
        <input type="hidden" id="txtQtyRemainingLabelId" runat="server" />
        <asp:TextBox ID="txtHidden" runat="server" Visible="false" />
    </form>
</body>
</html>
