<%@ Page Language="C#" AutoEventWireup="false" Inherits="norraNix.LoyaltyRewardShop" %>
<%@ Import Namespace="InternetTicketing.Infrastructure.Localisation" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title><%: LoyaltyRewardShop.KioskTitle %></title>
</head>
<body>
    <h1><%: LoyaltyRewardShop.KioskTitle %></h1>
    <p><%: LoyaltyRewardShop.TimeOfUpdate %> <span id="timeOfUpdate"><%: ViewModel.TimeOfUpdateFormatted %></span>.
       <%: LoyaltyRewardShop.PointsBalance %> <span id="pointsBalance"><%: ViewModel.CurrentBalanceFormatted %></span></p>
    <p id="message" class="message"></p>
    <div id="rewards"></div>
    <script type="text/javascript">
        var balance = <%= ViewModel.CurrentBalance %>;
        var categories = <%= new System.Web.Script.Serialization.JavaScriptSerializer().Serialize(ViewModel.RecognitionTypeCategories) %>;
        var cinemas = <%= new System.Web.Script.Serialization.JavaScriptSerializer().Serialize(ViewModel.Cinemas) %>;
        var texts = <%= new System.Web.Script.Serialization.JavaScriptSerializer().Serialize(new { LoyaltyRewardShop.PointsCost, LoyaltyRewardShop.Expiry, LoyaltyRewardShop.Remaining, LoyaltyRewardShop.NotApplicable, LoyaltyRewardShop.RedeemButton, LoyaltyRewardShop.PickupLocation, LoyaltyRewardShop.UnexpectedError }) %>;
        function el(tag, text) { var e = document.createElement(tag); if (text != null) e.appendChild(document.createTextNode(text)); return e; }
        // Draws the rewards by recognition type and item class; Redeem only where the balance covers the points.
        function draw() {
            var root = document.getElementById('rewards');
            root.innerHTML = '';
            categories.forEach(function (category) {
                root.appendChild(el('h2', category.Name));
                category.ItemClassCategories.forEach(function (itemClass) {
                    root.appendChild(el('h3', itemClass.Name));
                    itemClass.Items.forEach(function (item) {
                        var r = item.ManualRecognition, div = el('div');
                        div.className = 'reward';
                        [el('h4', item.Name), el('p', item.Description), el('p', texts.PointsCost + ' ' + r.PointsCost),
                         el('p', texts.Expiry + ' ' + (item.ExpiryDateFormatted || texts.NotApplicable)), el('p', item.CollectionNotes), el('p', item.CollectionPeriodNotes)]
                            .forEach(function (e) { div.appendChild(e); });
                        if (item.QuantityRemainingFormatted) div.appendChild(el('p', texts.Remaining + ' ' + item.QuantityRemainingFormatted));
                        var cinema = null;
                        if (r.IsCollected) {
                            cinema = el('select');
                            cinemas.forEach(function (c) { var o = el('option', c.Name); o.value = c.LoyaltyCinema.ID; cinema.appendChild(o); });
                            div.appendChild(el('span', texts.PickupLocation + ' ')); div.appendChild(cinema);
                        }
                        if (r.PointsCost <= balance) {
                            var button = el('button', texts.RedeemButton);
                            button.type = 'button';
                            button.onclick = function () { purchase(r.Id, cinema && parseInt(cinema.value, 10)); };
                            div.appendChild(button);
                        }
                        root.appendChild(div);
                    });
                });
            });
        }
        function purchase(recognitionId, cinemaId) {
            var request = new XMLHttpRequest();
            request.open('POST', 'Api/LoyaltyRewardShop/PurchaseReward/');
            request.setRequestHeader('Content-Type', 'application/json');
            request.onload = function () {
                var response = request.status == 200 ? JSON.parse(request.responseText) : { RedemptionMessage: texts.UnexpectedError };
                document.getElementById('message').textContent = response.RedemptionMessage;
                if (!response.RedemptionSuccessful) return;
                response.PointBalances.forEach(function (b) { if (b.IsDefault) document.getElementById('pointsBalance').textContent = b.PointsRemainingFormatted; });
                document.getElementById('timeOfUpdate').textContent = response.LoyaltyMemberUpdateDateFormatted;
                balance -= response.ManualRecognition.PointsCost;
                categories.forEach(function (c) { c.ItemClassCategories.forEach(function (ic) { ic.Items.forEach(function (i) {
                    if (i.ManualRecognition.Id == recognitionId && i.QuantityRemainingFormatted) i.QuantityRemainingFormatted = String(response.ManualRecognition.TotalAvailable);
                }); }); });
                draw();
            };
            request.send(JSON.stringify({ RecognitionId: recognitionId, LoyaltyCinemaId: cinemaId || null }));
        }
        draw();
    </script>
</body>
</html>
