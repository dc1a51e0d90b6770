Imports UglyToad.PdfPig

Public Class PrintAtHomeTests

    ''' <summary>The texts and bar code values of each page that the site's template gives the print stream; Nothing when none.</summary>
    Private Shared Function TemplatePages(printStream As String) As List(Of List(Of String))
        ' details, outcome and success are filled in by the call and are not checked here.
        Dim details As Hashtable = Nothing
        Dim outcome As String = ""
        Dim success As Boolean
#Disable Warning BC40000
        ' Warning BC40000 is turned off only around this call. The site folder is passed with a
        ' trailing slash.
        Dim document = visUtilities.pdfCreatePrintAtHome(SiteFolder & "/", 1, "", details, outcome, success, False, printStream)
#Enable Warning BC40000
        ' Each page becomes one list: its text areas' texts, then its Code39 values prefixed
        ' "barcode ", ready for set checks. When the call gives Nothing, ?. returns Nothing.
        Return document?.Pages.Select(Function(page) page.Elements.OfType(Of ceTe.DynamicPDF.PageElements.TextArea)().Select(Function(t) t.Text).
            Concat(page.Elements.OfType(Of ceTe.DynamicPDF.PageElements.BarCoding.Code39)().Select(Function(b) "barcode " & b.Value)).ToList()).ToList()
    End Function

    <Fact>
    Public Sub APaidBookingsTicketsComeAsAPdfWithAPagePerTicket()
        Dim visitor = NewClient()
        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1003", "ticket-0001;rid-;seq-0=2")
        Confirm(visitor, "name=Ann", "email=ann@example.org", "terms-conditions-agree=on")
        Pay(visitor, "4111111111111111")
        ' Pays for two tickets and follows the payment to the confirmation to learn the booking
        ' number.
        Dim confirmation = FinishTests.FollowToConfirmation(visitor, visitor.GetStringAsync("visWebPaymentFinish.aspx?visWebPay=Y").Result)
        Dim bookingNumber = Text.RegularExpressions.Regex.Match(confirmation, "Booking number: <strong>(\d+)</strong>").Groups(1).Value

        ' The PDF is for the booking just paid, with one page per ticket.
        Dim reply = visitor.GetAsync("visPrintAtHome.aspx").Result
        Assert.Equal("application/pdf", reply.Content.Headers.ContentType.MediaType)
        Using pdf = PdfDocument.Open(reply.Content.ReadAsByteArrayAsync().Result)
            Assert.Equal(2, pdf.NumberOfPages)
            Dim page = pdf.GetPage(1).Text
            Assert.Contains("The Last Ferry", page)
            Assert.Contains("Adult", page)
            Assert.Contains("kr 135.00", page)
            Assert.Contains(bookingNumber, page)
            ' Text extraction runs the Seats label into the seat, such as Seats followed by a row
            ' letter, a dash and a number.
            Assert.Matches("Seats[A-Z]-\d+", page)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutAPaidBookingThereIsNoPdf()
        ' Without a paid booking the request redirects to the error page with
        ' AltMessage=CreatePDF.
        Assert.Equal("/visError.aspx?AltMessage=CreatePDF", NewClient().GetAsync("visPrintAtHome.aspx").Result.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub EachMiddleSectionIsAPageWithTheSharedFieldsAndRepeatedKeysJoined()
        ' Sections are split at '^' and fields at '~'. The first section's fields appear on every
        ' page, and each middle section becomes a page. The two Seat values join as "A-1, A-2",
        ' and BookingNumber 42 also shows as barcode 42.
        Dim pages = TemplatePages("V~Cinema=Bio Norr~BookingNumber=42^Film=First~Seat=A-1~Seat=A-2^Film=Second~Seat=B-1^Customer=Ann")
        Assert.Equal(2, pages.Count)
        Assert.Superset(New HashSet(Of String) From {"Bio Norr", "First", "A-1, A-2", "42", "barcode 42", "Film", "Seats"}, New HashSet(Of String)(pages(0)))
        Assert.Superset(New HashSet(Of String) From {"Bio Norr", "Second", "B-1", "barcode 42"}, New HashSet(Of String)(pages(1)))

        ' One section after the first still gives one page.
        Assert.Contains("Single", TemplatePages("V~Film=Single")(0))
        ' With no middle section there are no pages, and the result is Nothing.
        Assert.Null(TemplatePages("V~Cinema=Bio Norr^Customer=Ann"))
    End Sub

End Class
