<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.visPurchaseRewards" %>
<%@ Import Namespace="Vista.Web.Language" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><%: LanguageManager.GetText("visPayWithPoints", "Title") %></title>
</head>
<body>
    <form id="frmPayWithPoints" runat="server">
        <p><asp:Label ID="lblBlurb" runat="server" /></p>
        <table class="pay-with-points">
            <tr><th><asp:Label ID="lblItemHeader" runat="server" /></th><th><asp:Label ID="lblPriceHeader" runat="server" /></th>
                <th><asp:Label ID="lblPointsRequiredHeader" runat="server" /></th><th><asp:Label ID="lblPointsUsedHeader" runat="server" /></th><th></th></tr>
            <asp:Repeater ID="rptPayWithPoints" runat="server">
                <ItemTemplate>
                    <tr id="trRedeemableItem" runat="server">
                        <td><asp:Label ID="lblItemDesc" runat="server" /></td>
                        <td><asp:Label ID="lblItemPrice" runat="server" /></td>
                        <td class="points-required"><asp:Label ID="lblPointsRequired" runat="server" /></td>
                        <td class="points-used"><asp:Label ID="lblPointsUsed" runat="server" /></td>
                        <td><asp:ImageButton ID="ibtnRedeem" runat="server" CssClass="redeem" OnClientClick="return redeem(this, 1);" />
                            <asp:ImageButton ID="ibtnUndo" runat="server" CssClass="undo" OnClientClick="return redeem(this, 0);" /></td>
                    </tr>
                </ItemTemplate>
            </asp:Repeater>
        </table>
        <p id="insufficientPoints" class="error" style="display:none"><%: LanguageManager.GetText("visPayWithPoints", "InsufficientPoints") %></p>
        <table class="points-totals">
            <tr><td><asp:Label ID="lblTotalPointsAvailableLabel" runat="server" /></td><td><asp:Label ID="lblTotalPointsAvailableValue" runat="server" /></td></tr>
            <tr><td><asp:Label ID="lblTotalPointsUsedLabel" runat="server" /></td><td><asp:Label ID="lblTotalPointsUsedValue" runat="server" /></td></tr>
            <tr><td><asp:Label ID="lblAmountSavedLabel" runat="server" /></td><td><asp:Label ID="lblAmountSavedValue" runat="server" /></td></tr>
            <tr><td><asp:Label ID="lblOrderTotalLabel" runat="server" /></td><td><asp:Label ID="lblOrderTotalValue" runat="server" /></td></tr>
        </table>
        <input type="hidden" name="txtRedeemedItemList" id="txtRedeemedItemList" />
        <asp:Image ID="imgProcessing" runat="server" ImageUrl="~/Processing.gif" style="display:none" />
        <p><asp:ImageButton ID="ibtnChangeTickets" runat="server" /> <asp:ImageButton ID="ibtnSelectConcessions" runat="server" />
            <asp:ImageButton ID="ibtnChangeSession" runat="server" /> <asp:ImageButton ID="ibtnSelectSeatsClick" runat="server" />
            <asp:ImageButton ID="ibtnNext" runat="server" /></p>
    </form>
    <script>
        // The rows and m_orderItemsJsonString follow the same order: a row's RowId is its item's index.
        var items = typeof m_orderItemsJsonString === 'undefined' ? [] : JSON.parse(m_orderItemsJsonString);
        function pointsUsed() {
            return items.reduce(function (sum, item) { return sum + (item.redeemedQty ? item.pointsCost : 0); }, 0);
        }
        function amountSaved() {
            return items.reduce(function (sum, item) { return sum + (item.redeemedQty ? item.valueInCents - item.discPriceInCents : 0); }, 0);
        }
        // Shows each row's buttons and points, keeps the chosen items in the form and asks the page to format the totals.
        function refresh() {
            var left = m_PointsAvailable - pointsUsed();
            document.querySelectorAll('tr[RowId]').forEach(function (row) {
                var item = items[+row.getAttribute('RowId')];
                row.querySelector('.redeem').style.display = !item.redeemedQty && item.pointsCost <= left ? '' : 'none';
                row.querySelector('.undo').style.display = item.redeemedQty ? '' : 'none';
                row.querySelector('.points-required span').textContent = item.redeemedQty ? '-' : item.pointsCost;
                row.querySelector('.points-used span').textContent = item.redeemedQty ? item.pointsCost : '-';
            });
            document.getElementById('txtRedeemedItemList').value = JSON.stringify(items);
            var request = new XMLHttpRequest();
            request.open('POST', 'visPayWithPoints.aspx?op=GetFormattedOrderLabels');
            request.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
            request.onload = function () {
                var labels = JSON.parse(request.responseText);
                ['lblOrderTotalValue', 'lblTotalPointsAvailableValue', 'lblAmountSavedValue', 'lblTotalPointsUsedValue'].forEach(function (id, i) {
                    document.getElementById(id).textContent = labels[i];
                });
            };
            request.send('OrderTotalInCents=' + (m_OrderTotalInCents + m_intAmountSavedInCents - amountSaved()) + '&PointsAvailable=' + left +
                '&TotalAmountSaved=' + amountSaved() + '&PointsUsed=' + pointsUsed());
        }
        function redeem(button, redeemed) {
            var item = items[+button.parentNode.parentNode.getAttribute('RowId')];
            var enough = !redeemed || item.pointsCost <= m_PointsAvailable - pointsUsed();
            document.getElementById('insufficientPoints').style.display = enough ? 'none' : '';
            if (enough) item.redeemedQty = redeemed;
            refresh();
            return false;
        }
        refresh();
    </script>
</body>
</html>
