''' <summary>
''' Drives the seat map pages over HTTP in three flows: choosing seats after ordering tickets,
''' changing seats of a session from the cart's dialog, and the seat-first site, where seats are
''' reserved before ticket types are chosen. Every choice goes through ChooseSeats, which loads the
''' page for its form state and posts Next with the seat string and the seating area. The seat
''' string, as built here, is a leading count followed by four pipe-separated fields per seat. Two
''' methods then open a second client on the same session to check that the first client's seats
''' show as taken and cannot be chosen again.
''' </summary>
Public Class SelectSeatsTests
    Private Const Session1004 As String = "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1004"
    Private Const SeatsPage As String = "visSelectSeats.aspx?visLang=1"

    Private Shared Function ChooseSeats(client As HttpClient, url As String, seatInfo As String, Optional area As String = "") As HttpResponseMessage
        ' The seating area is posted empty unless a test gives one.
        Return PostBack(client, url, client.GetStringAsync(url).Result, "ibtnNext", "txtSeatInfo=" & seatInfo, "seating-area=" & area)
    End Function

    <Fact>
    Public Sub ChosenSeatsAreStoredAndTakenForOthers()
        Dim visitor = NewClient()
        OrderTickets(visitor, Session1004, "ticket-0001;rid-;seq-0=2")
        ' Right after ordering, the map already marks seats as the visitor's own.
        Assert.Contains("class=""seat own""", visitor.GetStringAsync(SeatsPage).Result)
        ' A count of one seat for two tickets is refused.
        Assert.Contains("Please choose one seat for each ticket.", ChooseSeats(visitor, SeatsPage, "|1|0000000001|1|2|5").Content.ReadAsStringAsync().Result)
        Dim chosen = ChooseSeats(visitor, SeatsPage, "|2|0000000001|1|2|5|0000000001|1|2|6")
        Assert.Equal("/visSelectConcessions.aspx", chosen.Headers.Location.OriginalString)
        ' The chosen seats then show on the session's ticket page.
        Assert.Contains("B-5, B-6", GetPage(visitor, Session1004))

        Dim other = NewClient()
        OrderTickets(other, Session1004, "ticket-0001;rid-;seq-0=1")
        ' The second client sees the first client's seat as taken, and choosing it is refused.
        Assert.Contains("class=""seat taken"" data-seat=""0000000001|1|2|5""", other.GetStringAsync(SeatsPage).Result)
        Assert.Contains("Some of the seats you chose have just been taken.", ChooseSeats(other, SeatsPage, "|1|0000000001|1|2|5").Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub TheCartsDialogChangesTheSeatsOfASession()
        Dim visitor = NewClient()
        OrderTickets(visitor, "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1002", "ticket-0002;rid-;seq-0=1")
        Const Dialog As String = "SelectSeatsDialog.aspx?txtSessionId=1002"
        Assert.Contains("Change seats for this session", visitor.GetStringAsync(Dialog).Result)
        ' The dialog's reply closes the dialog through the parent page's script instead of
        ' redirecting.
        Dim done = ChooseSeats(visitor, Dialog, "|1|0000000001|1|4|9").Content.ReadAsStringAsync().Result
        Assert.Contains("window.parent.Vista.Cart.SelectSeatsDialog.close()", done)
        Assert.Contains("D-8", GetPage(visitor, "visSelectTickets.aspx?cinemacode=0001&txtSessionId=1002"))
    End Sub

    <Fact>
    Public Sub SeatFirstReservesTheSeatsBeforeTheTicketsAreChosen()
        Dim visitor = NewClient(SeatFirstBaseUrl)
        Const Seats1003 As String = "visSelectSeats.aspx?cinemacode=0001&txtSessionId=1003"
        ' Opens the seat page on the seat-first site before the helper loads it again and posts.
        visitor.GetStringAsync(Seats1003).Wait()
        ' Reserving seats in area 0000000001 redirects to ticket selection.
        Dim reserved = ChooseSeats(visitor, Seats1003, "|2|0000000001|1|3|1|0000000001|1|3|2", "0000000001")
        Assert.Equal("/visSelectTickets.aspx", reserved.Headers.Location.OriginalString)
        Dim ticketPage = GetPage(visitor, "visSelectTickets.aspx")
        ' For these seats the ticket page offers type 0001 but not 0004.
        Assert.Contains("ticket-0001;", ticketPage)
        Assert.DoesNotContain("ticket-0004;", ticketPage)
        ' One ticket each of two types fills the two reserved seats and leads on to concessions.
        Assert.Equal("/visSelectConcessions.aspx?visLang=1", OrderTickets(visitor, "visSelectTickets.aspx", "ticket-0001;rid-;seq-0=1", "ticket-0002;rid-;seq-0=1").Headers.Location.OriginalString)

        Dim other = NewClient(SeatFirstBaseUrl)
        Dim otherMap = other.GetStringAsync(Seats1003).Result
        ' Both reserved seats show as taken to another visitor of the session.
        Assert.Contains("class=""seat taken"" data-seat=""0000000001|1|3|1""", otherMap)
        Assert.Contains("class=""seat taken"" data-seat=""0000000001|1|3|2""", otherMap)
        ' Seats in area 0000000002 can still be chosen.
        Dim lounge = ChooseSeats(other, Seats1003, "|2|0000000002|2|1|1|0000000002|2|1|2", "0000000002")
        Assert.Equal("/visSelectConcessions.aspx", lounge.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub ASoldOutSessionHidesTheMap()
        ' For session 1005 the page shows the no-tickets message instead of the seat plan.
        Dim page = GetPage(NewClient(SeatFirstBaseUrl), "visSelectSeats.aspx?cinemacode=0001&txtSessionId=1005")
        Assert.Contains("There are no tickets available for the session you selected.", page)
        Assert.DoesNotContain("class=""seat-plan""", page)
    End Sub

End Class
