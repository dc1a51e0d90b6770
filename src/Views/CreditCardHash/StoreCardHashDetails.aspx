<%@ Page Language="C#" Inherits="System.Web.Mvc.ViewPage<norraNix.Controller.CardHashDetailsViewModel>" %>
<% var detail = Model.CardHashDetail ?? new Vista.Connect.CreditCard.CardHashDetail(); %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>Card hash details</title>
</head>
<body>
    <dl class="card-hash-details">
        <dt>User session</dt><dd><%: detail.UserSessionId %></dd>
        <dt>Card type</dt><dd><%: detail.CardType %></dd>
        <dt>Card number</dt><dd><%: detail.MaskedCardNumber %></dd>
        <dt>Card hash</dt><dd><%: detail.CardHash %></dd>
    </dl>
    <p class="result"><%: Model.ValidationResult.IsValid ? "Valid" : "Not valid: " + Model.ValidationResult.Reason %></p>
</body>
</html>
