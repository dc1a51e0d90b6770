Imports InternetTicketing.Domain.Services
Imports Vista.Connect

''' <summary>
''' The order rules of the site's own domain classes, run in-process against the stand-in server.
''' </summary>
Public Class OrderRuleTests

    Private Shared Function NewWebClientOrder(ParamArray sessionIds As Integer()) As WebClient.Order
        Dim outcome As String = Nothing
        Dim order As New WebClient.Order(Guid.NewGuid().ToString("N"), "Tests", outcome, "", "N", False)
        For Each sessionId In sessionIds
            order.Sessions.Add(sessionId)
        Next
        order.PersistOrder(outcome)
        Return order
    End Function

    Private Shared Function NewOrderDomainService() As OrderDomainService
        Dim logger As New Vista.Web.Logger(IO.Path.Combine(IO.Path.GetTempPath(), "norraNix-tests.log"), False)
        Return New OrderDomainService(logger, New InternetTicketingConfigurationService(Nothing))
    End Function

    <Fact>
    Public Sub ExpiredSessionsAreRemovedAndAnOrderWithNoneLeftIsCancelled()
        Dim service = NewOrderDomainService()
        Dim webOrder = NewWebClientOrder(1006, 1002)
        Dim order As New Order With {.UserSessionId = webOrder.UserId}
        Assert.Equal(ExpiredSessionRemovalStatus.SessionExpired, service.RemoveAnyExpiredSessions(webOrder, order))
        Assert.Null(webOrder.Sessions.Session(1006))
        Assert.NotNull(webOrder.Sessions.Session(1002))

        webOrder = NewWebClientOrder(1006)
        order = New Order With {.UserSessionId = webOrder.UserId}
        Assert.Equal(ExpiredSessionRemovalStatus.OrderExpired, service.RemoveAnyExpiredSessions(webOrder, order))
        Assert.Null(order)
        Assert.Null(StandIn.CinemaServer.Current.GetOrder(webOrder.UserId))

        Assert.Equal(ExpiredSessionRemovalStatus.NoneExpired, service.RemoveAnyExpiredSessions(NewWebClientOrder(1002), New Order))
    End Sub

    <Fact>
    Public Sub ANewSessionCancelsAnOrderWhoseTimeIsUp()
        Dim service = NewOrderDomainService()
        Assert.Equal(ExpiredSessionRemovalStatus.NoneExpired, service.ResetOrderForNewSession(NewWebClientOrder(1002), Nothing))

        Dim webOrder = NewWebClientOrder(1002)
        Dim order As New Order With {.UserSessionId = webOrder.UserId, .LastUpdatedTime = Date.Now.AddHours(-1)}
        service.ResetOrderForNewSession(webOrder, order)
        Assert.Null(order)
        Assert.Null(StandIn.CinemaServer.Current.GetOrder(webOrder.UserId))
    End Sub

    <Fact>
    Public Sub TheOrderVersionTravelsInItsHiddenField()
        Dim field As New System.Web.UI.HtmlControls.HtmlInputHidden
        Dim updated = New Date(2026, 12, 15, 18, 30, 5, DateTimeKind.Local)
        Dim tracker As New WebFormsOrderVersionTracker(New Order With {.LastUpdatedTime = updated}, field, New System.Web.UI.Page())
        Assert.Equal(updated.ToString("o"), field.Value)
        Assert.Equal(updated, tracker.GetClientOrderLastUpdatedTime().Value)
        tracker.SetClientOrderLastUpdatedTime(Nothing)
        Assert.Null(tracker.GetClientOrderLastUpdatedTime())
    End Sub

    <Fact>
    Public Sub ChosenSeatsTravelAsSeatDataToTheTickets()
        Dim outcome As String = Nothing
        Dim webOrder = NewWebClientOrder()
        webOrder.Sessions.Add(1004).Tickets.AddTicket(New WebClient.TicketData With {.TicketType = "0001", .Qty = 2, .IsSeatAllocationOn = True})
        webOrder.OrderTickets(1004, True, False, False, outcome)
        Dim service As New OrderTicketDomainService(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) With {.WebClientOrder = webOrder}
        service.SetSelectedSeats(New Session With {.SessionId = "1004"}, {New SeatData With {.AreaCategoryCode = "0000000001", .AreaNumber = 1, .RowIndex = 2, .ColumnIndex = 3}, New SeatData With {.AreaCategoryCode = "0000000001", .AreaNumber = 1, .RowIndex = 2, .ColumnIndex = 4}})
        Assert.True(webOrder.Sessions.Session(1004).SeatsSelected)
        webOrder.PersistOrder(outcome)
        Dim order As New Order With {.UserSessionId = webOrder.UserId}
        Dim orders As New Vista.Connect.Repositories.DCEngine.OrderRepository
        orders.ReloadOrder(order)
        Call New Vista.Connect.Repositories.DCEngine.OrderTicketRepository().LoadTicketsForOrder(order)
        Assert.Equal({"B-3", "B-4"}, order.AllTickets.SelectMany(Function(t) t.Seats).ToArray())
    End Sub

    <Fact>
    Public Sub TicketTypesBecomeTicketDataWithLoyaltyFlagsAndFees()
        Dim service As New OrderTicketDomainService(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, New InternetTicketingConfigurationService(Nothing), Nothing)
        Dim member = service.MapTicketTypeToTicketData(New SessionTicketType With {.TicketTypeCode = "0006", .PriceInCents = 9900, .TicketFeeInCents = 300, .LoyaltyRecognitionId = "R1", .LoyaltyPointsCost = 50})
        Assert.True(member.IsLoyaltyReward)
        Assert.True(member.IsLoyaltyAdjustedPrice)
        Assert.Equal(50D, member.LoyaltyPointsCost)
        Assert.Equal(300, member.TotalTicketFeeInCents)
        Dim standard = service.MapTicketTypeToTicketData(New SessionTicketType With {.TicketTypeCode = "0001", .PriceInCents = 13500})
        Assert.False(standard.IsLoyaltyReward)
        Assert.Equal(0D, standard.LoyaltyPointsCost)
        Assert.Equal(13500L, standard.TicketPriceCents)
    End Sub

End Class
