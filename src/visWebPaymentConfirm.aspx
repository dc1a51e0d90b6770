<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.visWebPaymentConfirm" %>
<%@ Register TagPrefix="uc" TagName="OrderSummary" Src="~/visOrderSummary.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title></title>
</head>
<body>
    <form id="frmWebPaymentConfirm" runat="server">
        <it:CountdownControl ID="countdownTimer" runat="server" />
        <p class="welcome"><asp:Label ID="lblWelcome" runat="server" Text="Welcome" /></p>
        <uc:OrderSummary ID="visOrderSummary" runat="server" />
        <asp:Table ID="tblError" runat="server" CssClass="ErrorTable" />
        <p><asp:Label ID="lblAbovePayDetail" runat="server" /></p>
        <asp:Table ID="tblExtraCardDetails" runat="server" CssClass="PaymentDetailsTable" EnableViewState="false" />
        <asp:Image ID="imgProcessing" runat="server" ImageUrl="~/Processing.gif" style="display:none" />
        <p><asp:Label ID="lblPaymentWarning" runat="server" /></p>
        <p><asp:Label ID="lblVerify" runat="server" /></p>
        <p><asp:Label ID="lblBackOptions" runat="server" /></p>
        <table class="navigation">
            <tr id="rowSingleSessionNavButtons" runat="server">
                <td><a id="lnkChangeTickets" runat="server"><img id="imgChangeTickets" runat="server" alt="" /></a></td>
                <td><a id="lnkChangeSeats" runat="server"><img id="imgChangeSeats" runat="server" alt="" /></a></td>
                <td><a id="lnkChangeConcessions" runat="server"><img id="imgChangeConcessions" runat="server" alt="" /></a></td>
                <td><a id="lnkCancelOrder" runat="server"><img id="imgCancelOrder" runat="server" alt="" /></a></td>
            </tr>
        </table>
        <p><asp:ImageButton ID="ibtnCancel" runat="server" /></p>

        <input type="hidden" id="txtPayClick" runat="server" />
        <input type="hidden" id="txtPaymentAttempts" runat="server" />
        <input type="hidden" id="txtMovieName" runat="server" />
        <input type="hidden" id="txtMovieRating" runat="server" />
        <input type="hidden" id="txtCinemaName" runat="server" />
        <input type="hidden" id="txtSessionDate" runat="server" />
        <input type="hidden" id="txtSessionTime" runat="server" />
        <input type="hidden" id="txtTicketInfo" runat="server" />
        <input type="hidden" id="txtConcessionInfo" runat="server" />
        <input type="hidden" id="txtPointsCost" runat="server" />
        <input type="hidden" id="txtOrderTotal" runat="server" />
        <input type="hidden" id="txtCinemaOpName" runat="server" />
        <input type="hidden" id="txtTechnicalDetails" runat="server" />
        <input type="hidden" id="txtPrintAtHome" runat="server" />
        <input type="hidden" id="txtCinEmailDisplayName" runat="server" />
        <input type="hidden" id="txtCinEmailFromAddress" runat="server" />
        <input type="hidden" id="txtCinEmailCopyAddress" runat="server" />
        <input type="hidden" id="txtDateOrderChanged" runat="server" />
        <input type="hidden" id="txtOrderModified" name="txtOrderModified" value="N" />
        <input type="hidden" id="txtCancelClick" runat="server" />
        <input type="hidden" id="txtSelectedMobileMake" runat="server" />
        <input type="hidden" id="txtLoyaltyMemberChecked" runat="server" />
        <input type="hidden" id="visPayerID" runat="server" />
        <input type="hidden" id="visAuthID" runat="server" />
        <input type="hidden" id="visCardType" runat="server" />
        <input type="hidden" id="visUserID" runat="server" />
        <div style="display:none">
            <asp:Button ID="btnPayNowClick" runat="server" />
            <asp:Button ID="btnBackSeatsClick" runat="server" />
            <asp:Button ID="btnCancelClick" runat="server" />
            <asp:Button ID="btnBackTicketsClick" runat="server" />
        </div>
    </form>
    <script>
        // The image buttons post through the hidden buttons, which the server handles; each is clicked once.
        function DisableButtons(button, target) {
            if (window.event) window.event.preventDefault();
            button.style.visibility = 'hidden';
            document.getElementById(target).click();
        }
        function PClick(button) {
            document.getElementById('txtPayClick').value = 'Yes';
            document.getElementById('imgProcessing').style.display = '';
            DisableButtons(button, 'btnPayNowClick');
        }
        function DisableFormImageButtons() {
            var buttons = document.querySelectorAll('input[type=image]');
            for (var i = 0; i < buttons.length; i++) buttons[i].style.visibility = 'hidden';
        }
        function CheckNumeric(field) {
            field.value = field.value.replace(/[^0-9]/g, '');
        }
        function SaveLoyaltyCheckboxState() {
            document.getElementById('txtLoyaltyMemberChecked').value = document.getElementById('chkLoyalty').checked;
        }
        // The box's own onclick only posts back (Mono renders no wrapper for its other attributes): save its state first.
        if (document.getElementById('chkLoyalty')) document.getElementById('chkLoyalty').addEventListener('click', SaveLoyaltyCheckboxState);
        function SaveMobileMakeSelected() {
            document.getElementById('txtSelectedMobileMake').value = document.getElementById('dropMobileMake').value;
        }
        function LoadMobileThumbnail() {
            var model = document.getElementById('dropMobileModel').value, thumb = document.getElementById('imgMobileThumb');
            thumb.alt = model;
            thumb.style.display = model ? '' : 'none';
        }
    </script>
</body>
</html>
