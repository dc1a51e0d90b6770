<%@ Control Language="C#" AutoEventWireup="false" Inherits="norraNix.Controls.AssignGiftDialog" %>
<%@ Import Namespace="Vista.Web.Language" %>
<fieldset id="assign-gift-dialog" class="assign-gift-dialog" style="display: none">
    <legend><%: LanguageManager.GetText("Shop", "Gift") %></legend>
    <% foreach (var field in Fields.Fields) { %>
    <label><%: field.Value.LabelText %> <input data-field="<%: field.Key %>" type="<%= field.Value.IsEmail ? "email" : "text" %>" maxlength="<%= field.Value.MaxLength %>"<%= field.Value.IsRequired ? " required" : "" %> /></label>
    <% } %>
    <label><%: LanguageManager.GetText("Shop", "Quantity") %> <input data-field="Quantity" type="number" min="1" value="1" /></label>
    <p class="error" id="assign-gift-error"></p>
    <button type="button" onclick="AssignGift.save()"><%: LanguageManager.GetText("AssignGift", "Save") %></button>
    <button type="button" onclick="AssignGift.close()"><%: LanguageManager.GetText("AssignGift", "Cancel") %></button>
</fieldset>
<ul id="gift-recipient-list"></ul>
<input type="hidden" id="gift-recipients" name="gift-recipients" />
<script>
    // Each gift goes to one recipient; the recipients are posted to the shop as JSON in gift-recipients.
    var AssignGift = {
        names: { Name: 'name', Email: 'email', SenderName: 'senderName', GiftMessage: 'message' },
        recipients: [],
        dialog: function () { return document.getElementById('assign-gift-dialog'); },
        open: function (itemId, description) { this.itemId = itemId; this.description = description; this.dialog().style.display = 'block'; },
        close: function () { this.dialog().style.display = 'none'; },
        save: function () {
            var recipient = { gifts: {} }, inputs = this.dialog().getElementsByTagName('input'), quantity = 1;
            for (var i = 0; i < inputs.length; i++) {
                if (!inputs[i].checkValidity()) { document.getElementById('assign-gift-error').innerHTML = inputs[i].validationMessage; inputs[i].focus(); return; }
                var field = inputs[i].getAttribute('data-field');
                if (field === 'Quantity') { quantity = parseInt(inputs[i].value, 10); } else { recipient[this.names[field]] = inputs[i].value; }
            }
            recipient.gifts[this.itemId] = quantity;
            this.recipients.push(recipient);
            document.getElementById('gift-recipients').value = JSON.stringify(this.recipients);
            var entry = document.createElement('li');
            entry.appendChild(document.createTextNode(quantity + ' x ' + this.description + ': ' + recipient.name + ' <' + recipient.email + '>'));
            document.getElementById('gift-recipient-list').appendChild(entry);
            document.getElementById('assign-gift-error').innerHTML = '';
            this.close();
        }
    };
</script>
