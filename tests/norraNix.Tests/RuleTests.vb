Imports System.Collections.Specialized
Imports InternetTicketing.Infrastructure.Routing
Imports InternetTicketing.Infrastructure.Routing.Configuration
Imports Vista.Connect.Services
Imports Vista.Web

Public Class RuleTests

    <Fact>
    Public Sub ErrorPageUrlCarriesTheMessageAndLanguage()
        ' True gives language 1 and no message. False gives language 2 after the AltMessage.
        Assert.Equal("visError.aspx?visLang=1", InternalUrls.GetErrorPageUrl(True))
        Assert.Equal("visError.aspx?AltMessage=NoTickets&visLang=2", InternalUrls.GetErrorPageUrl(False, InternalUrls.ErrorMessage.NoTickets))
    End Sub

    <Fact>
    Public Sub ParsePostValueTakesThePrefixedFieldsAsNumbers()
        Dim form As New NameValueCollection From {{"qty_A", "2"}, {"qty_B", "x"}, {"other", "5"}}
        ' Only keys with the prefix are kept, with the prefix cut off. A value that is not a
        ' number becomes 0, and a Nothing form gives an empty result.
        Dim values = FormUtility.ParsePostValue(form, "qty_")
        Assert.Equal(2, values.Count)
        Assert.Equal(2, values("A"))
        Assert.Equal(0, values("B"))
        Assert.Empty(FormUtility.ParsePostValue(Nothing, "qty_"))
    End Sub

    <Fact>
    Public Sub OrderValidationErrorsLeadToTheirCartMessages()
        ' Sets the shared, static pages configuration that the URL helper builds its URLs from. It
        ' must be in place before the first call.
        TicketingUrls.Pages = New TicketingPagesConfiguration(New DefaultPageBuilder())
        ' A result with no validation error gives no cart URL.
        Assert.Null(OrderCartUrlHelper.GetOrderCartUrlFromOrderValidationResult(New ValidationResult(Of OrderErrors)(), True))
        Dim paymentStarted = New ValidationResult(Of OrderErrors) With {.ValidationError = New OrderErrors With {.PaymentStarted = True, .OrderModifiedElsewhere = True}}
        ' With both flags set, message 2 is chosen over 5, the message for modified elsewhere
        ' alone.
        Assert.Equal("OrderCart.aspx?cartMessage=2", OrderCartUrlHelper.GetOrderCartUrlFromOrderValidationResult(paymentStarted, True))
        Dim otherCinema = New ValidationResult(Of OrderErrors) With {.ValidationError = New OrderErrors With {.CanOnlyOrderItemsForSingleCinema = True}}
        ' False appends visLang=2.
        Assert.Equal("OrderCart.aspx?cartMessage=3&visLang=2", OrderCartUrlHelper.GetOrderCartUrlFromOrderValidationResult(otherCinema, False))
        Dim modified = New ValidationResult(Of OrderErrors) With {.ValidationError = New OrderErrors With {.OrderModifiedElsewhere = True}}
        Assert.Equal("OrderCart.aspx?cartMessage=5", OrderCartUrlHelper.GetOrderCartUrlFromOrderValidationResult(modified, True))
    End Sub

    <Fact>
    Public Sub ValidateEmailAcceptsOnlyAddressLikeText()
        Assert.True(visUtilities.ValidateEmail("ann@cinema.example"))
        ' A doubled @, a domain without a dot, a domain starting with a dot and a trailing dot are
        ' each refused.
        Assert.False(visUtilities.ValidateEmail("ann@@cinema.example"))
        Assert.False(visUtilities.ValidateEmail("ann@cinema"))
        Assert.False(visUtilities.ValidateEmail("ann@.cinema.example"))
        Assert.False(visUtilities.ValidateEmail("ann@cinema.example."))
    End Sub

    <Fact>
    Public Sub SeatsSortByRowThenNumber()
        Dim seats As Object() = {"B2", "A10", "A9"}
        ' Rows compare by letter and seats by number, so A9 comes before A10, although a plain
        ' string order would put A10 first. B2 sorts last.
        visUtilities.DoSort(seats, AddressOf visUtilities.CompareSeats)
        Assert.Equal(New Object() {"A9", "A10", "B2"}, seats)
    End Sub

    <Fact>
    Public Sub TemplatesTakeTheirTokensValues()
        Dim values As New Hashtable From {{"<SESS_BOOKING>", "100042"}, {"<MBR_FNAME>", "Ann"}}
        ' Every occurrence of a token is replaced, as the booking token used twice shows.
        Assert.Equal("Dear Ann, booking 100042 (100042)", visUtilities.EmailInsertDynamicInfo("Dear <MBR_FNAME>, booking <SESS_BOOKING> (<SESS_BOOKING>)", values))
    End Sub

End Class
