<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.visLtyPurchaseRewardsKiosk" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><%: InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.KioskTitle %></title>
    <script type="text/javascript">
        function ReturnControlToKiosk() { window.close(); return false; }
        function ShowHideElement(id) { var e = document.getElementById(id); e.style.display = e.style.display == 'none' ? 'block' : 'none'; }
        function ItemGroupClicked(tableId, recogTypeName) {
            var current = document.getElementById('txtCurrentRewardGroupTableId');
            document.getElementById(current.value).style.display = 'none';
            document.getElementById(tableId).style.display = 'block';
            current.value = tableId;
            document.getElementById('lblCategory').innerHTML = recogTypeName;
            return false;
        }
        // Opens the confirmation page for one reward with its hidden fields (txtItemGroup, ...) as the query.
        function OpenRedeemConfirmationWindow(itemGroupId, itemClassId, itemCodeId, itemNameId, recogIdId, pointsCostId, isCollectedId, limitToComplexIdId, pickupNotesId, pickupExpiryId, qtyRemainingLabelId, lang) {
            var fields = { txtItemGroup: itemGroupId, txtItemClass: itemClassId, txtItemCode: itemCodeId, txtItemName: itemNameId, txtRecogId: recogIdId, txtPointsCost: pointsCostId,
                txtIsCollected: isCollectedId, txtLimitToComplexId: limitToComplexIdId, txtPickupNotes: pickupNotesId, txtPickupExpiry: pickupExpiryId };
            var query = 'visLang=' + lang + '&txtIsKioskMode=Y&txtQtyRemainingLabelId=' + encodeURIComponent(qtyRemainingLabelId);
            for (var name in fields) query += '&' + name + '=' + encodeURIComponent(document.getElementById(fields[name]).value);
            location.href = 'visLtyPurchaseRewardConfirmationKiosk.aspx?' + query;
            return false;
        }
    </script>
</head>
<body>
    <form id="frmLtyPurchaseRewards" runat="server">
        <div id="divError" runat="server" visible="false" class="error">
            <p><asp:Label ID="lblErrorMsg" runat="server" /></p>
            <asp:LinkButton ID="ibtnKioskErrorCancel" runat="server" Visible="false" />
        </div>
        <h1><asp:Label ID="lblHeader" runat="server" /></h1>
        <table id="tblMemberDetails" runat="server" class="member-details">
            <tr><td><asp:Label ID="lblTime" runat="server" /></td><td><asp:Label ID="lblTimeValue" runat="server" /></td></tr>
            <tr><td><asp:Label ID="lblPointsBalance" runat="server" /></td><td><asp:Label ID="lblPointsBalanceValue" runat="server" /></td></tr>
            <tr><td colspan="2"><asp:LinkButton ID="ibtnKioskCancel" runat="server" /></td></tr>
        </table>
        <p><asp:Label ID="lblDetails" runat="server" /></p>
        <div id="divRewardGroupButtons" runat="server" class="reward-groups">
            <asp:Repeater ID="rptRewardGroupButtons" runat="server">
                <ItemTemplate><asp:LinkButton ID="ibtnRewardGroup" runat="server" Visible="false" /></ItemTemplate>
            </asp:Repeater>
        </div>
        <div id="divRewardCategory" runat="server"><h2><asp:Label ID="lblCategory" runat="server" /></h2></div>
        <asp:Repeater ID="rptRewardGroups" runat="server">
            <ItemTemplate>
                <table id="tblRewards" runat="server" class="reward-group"><tr><td>
                    <asp:Repeater ID="rptRewardCategories" runat="server">
                        <ItemTemplate>
                            <h3><a id="lnkRewardCategory" runat="server"></a></h3>
                            <table id="tblRewardItems" runat="server" class="reward-class"><tr><td>
                                <asp:Repeater ID="rptRewards" runat="server">
                                    <ItemTemplate>
                                        <div class="reward">
                                            <asp:Image ID="imgReward" runat="server" />
                                            <h4><asp:Label ID="lblName" runat="server" /></h4>
                                            <p><asp:Label ID="lblMessage" runat="server" /></p>
                                            <p><asp:Label ID="lblPointsCostLabel" runat="server" /> <asp:Label ID="lblPointsCost" runat="server" CssClass="points-cost" /></p>
                                            <p><asp:Label ID="lblExpiryLabel" runat="server" /> <asp:Label ID="lblExpiryValue" runat="server" CssClass="expiry" /></p>
                                            <p><asp:Label ID="lblQtyRemainingLabel" runat="server" /> <asp:Label ID="lblQtyRemaining" runat="server" CssClass="remaining" /></p>
                                            <input type="hidden" id="txtItemGroup" runat="server" /><input type="hidden" id="txtItemClass" runat="server" />
                                            <input type="hidden" id="txtItemCode" runat="server" /><input type="hidden" id="txtItemName" runat="server" />
                                            <input type="hidden" id="txtRecogId" runat="server" /><input type="hidden" id="txtPointsCost" runat="server" />
                                            <input type="hidden" id="txtIsCollected" runat="server" /><input type="hidden" id="txtLimitToComplexId" runat="server" />
                                            <input type="hidden" id="txtPickupExpiry" runat="server" /><input type="hidden" id="txtPickupNotes" runat="server" />
                                            <asp:LinkButton ID="ibtnRedeem" runat="server" CssClass="redeem" />
                                        </div>
                                    </ItemTemplate>
                                </asp:Repeater>
                            </td></tr></table>
                        </ItemTemplate>
                    </asp:Repeater>
                </td></tr></table>
            </ItemTemplate>
        </asp:Repeater>
        <input type="hidden" id="txtCurrentRewardGroupTableId" runat="server" />
        <input type="hidden" id="txtItemGroup" runat="server" /><input type="hidden" id="txtItemClass" runat="server" />
        <input type="hidden" id="txtItemCode" runat="server" /><input type="hidden" id="txtItemName" runat="server" />
        <input type="hidden" id="txtRecogId" runat="server" /><input type="hidden" id="txtPointsCost" runat="server" />
        <input type="hidden" id="txtIsCollected" runat="server" /><input type="hidden" id="txtLimitToComplexId" runat="server" />
        <input type="hidden" id="txtPickupNotes" runat="server" /><input type="hidden" id="txtPickupExpiry" runat="server" />
        <input type="hidden" id="txtIsKioskMode" runat="server" /><input type="hidden" id="txtQtyRemainingLabelId" runat="server" />
    </form>
</body>
</html>
