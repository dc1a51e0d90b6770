Imports InternetTicketing.Domain.Services
Imports Vista.Connect

''' <summary>
''' The order rules of the site's own domain classes, run in-process against the stand-in server.
''' </summary>
Public Class OrderRuleTests

    ''' <summary>
    ''' The "N" format gives 32 hex digits without hyphens, so each order gets a fresh id. outcome
    ''' goes to both the constructor and PersistOrder and is never checked here. Sessions are added
    ''' before PersistOrder so the stored order holds them.
    ''' </summary>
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
        ' The logger writes to a file in the temp folder, and the configuration service is built
        ' with Nothing.
        Dim logger As New Vista.Web.Logger(IO.Path.Combine(IO.Path.GetTempPath(), "norraNix-tests.log"), False)
        Return New OrderDomainService(logger, New InternetTicketingConfigurationService(Nothing))
    End Function

    <Fact>
    Public Sub ExpiredSessionsAreRemovedAndAnOrderWithNoneLeftIsCancelled()
        Dim service = NewOrderDomainService()
        Dim webOrder = NewWebClientOrder(1006, 1002)
        Dim order As New Order With {.UserSessionId = webOrder.UserId}
        ' Of sessions 1006 and 1002, only 1006 is taken out. The result is SessionExpired because
        ' the order still holds 1002.
        Assert.Equal(ExpiredSessionRemovalStatus.SessionExpired, service.RemoveAnyExpiredSessions(webOrder, order))
        Assert.Null(webOrder.Sessions.Session(1006))
        Assert.NotNull(webOrder.Sessions.Session(1002))

        webOrder = NewWebClientOrder(1006)
        order = New Order With {.UserSessionId = webOrder.UserId}
        ' When the only session is removed, the result is OrderExpired and the passed order
        ' variable comes back as Nothing. The server then no longer returns an order for that
        ' user.
        Assert.Equal(ExpiredSessionRemovalStatus.OrderExpired, service.RemoveAnyExpiredSessions(webOrder, order))
        Assert.Null(order)
        Assert.Null(StandIn.CinemaServer.Current.GetOrder(webOrder.UserId))

        ' An order with no expired session is left alone, even with an empty Order object.
        Assert.Equal(ExpiredSessionRemovalStatus.NoneExpired, service.RemoveAnyExpiredSessions(NewWebClientOrder(1002), New Order))
    End Sub

    <Fact>
    Public Sub ANewSessionCancelsAnOrderWhoseTimeIsUp()
        Dim service = NewOrderDomainService()
        ' With Nothing as the order, there is nothing to reset.
        Assert.Equal(ExpiredSessionRemovalStatus.NoneExpired, service.ResetOrderForNewSession(NewWebClientOrder(1002), Nothing))

        Dim webOrder = NewWebClientOrder(1002)
        ' A last update an hour ago counts as timed out, so the reset clears the variable and
        ' removes the order from the server.
        Dim order As New Order With {.UserSessionId = webOrder.UserId, .LastUpdatedTime = Date.Now.AddHours(-1)}
        service.ResetOrderForNewSession(webOrder, order)
        Assert.Null(order)
        Assert.Null(StandIn.CinemaServer.Current.GetOrder(webOrder.UserId))
    End Sub

    <Fact>
    Public Sub TicketTypesBecomeTicketDataWithLoyaltyFlagsAndFees()
        ' Only the configuration service is supplied, so this mapping must not use any of the
        ' other dependencies.
        Dim service As New OrderTicketDomainService(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, New InternetTicketingConfigurationService(Nothing), Nothing)
        ' A recognition id with a points cost makes a loyalty reward at an adjusted price. The
        ' 300-cent fee is carried through as TotalTicketFeeInCents.
        Dim member = service.MapTicketTypeToTicketData(New SessionTicketType With {.TicketTypeCode = "0006", .PriceInCents = 9900, .TicketFeeInCents = 300, .LoyaltyRecognitionId = "R1", .LoyaltyPointsCost = 50})
        Assert.True(member.IsLoyaltyReward)
        Assert.True(member.IsLoyaltyAdjustedPrice)
        Assert.Equal(50D, member.LoyaltyPointsCost)
        Assert.Equal(300, member.TotalTicketFeeInCents)
        ' Without loyalty fields the ticket is no reward, costs 0 points and keeps its 13500 cents
        ' as a Long price.
        Dim standard = service.MapTicketTypeToTicketData(New SessionTicketType With {.TicketTypeCode = "0001", .PriceInCents = 13500})
        Assert.False(standard.IsLoyaltyReward)
        Assert.Equal(0D, standard.LoyaltyPointsCost)
        Assert.Equal(13500L, standard.TicketPriceCents)
    End Sub

End Class
