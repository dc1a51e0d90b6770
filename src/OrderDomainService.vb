' Cancels orders and removes expired sessions from them, keeping the web-client order and the
' caller's fuller order reference in step. CancelOrder tries a direct cancel and falls back to
' moving the order for later cancelling. ResetOrderForNewSession either cancels outright or, for
' multi-session orders, cancels a timed-out order or hands over to RemoveAnyExpiredSessions, which
' can itself end in CancelOrder. The fuller order is passed ByRef so that a cancel can set the
' caller's variable to Nothing.
Imports InternetTicketing.Domain.Services
Imports InternetTicketing.Domain
Imports Vista.Connect.WebClient
Imports Vista.Web

Public Class OrderDomainService

    Private ReadOnly _logger As Vista.Web.ILogger
    Private ReadOnly _appConfigurationService As IInternetTicketingConfigurationService

    Public Sub New(logger As Vista.Web.ILogger, clientApplicationConfigurationService As IInternetTicketingConfigurationService)
        _logger = logger
        _appConfigurationService = clientApplicationConfigurationService
    End Sub

    ''' <summary>
    ''' Overload for callers that hold no fuller order; Nothing is passed in its place.
    ''' </summary>
    Public Sub CancelOrder(webClientOrder As Order)
        CancelOrder(webClientOrder, Nothing)
    End Sub

    ''' <summary>
    ''' A Nothing web-client order only logs and clears the caller's order. Otherwise a failed
    ''' Cancel falls back to moving the order for cancelling later, and an exception is thrown only
    ''' when both fail. After either succeeds, the current session ID is blanked and the caller's
    ''' order reference set to Nothing.
    ''' </summary>
    Public Sub CancelOrder(webClientOrder As Order, ByRef order As Vista.Connect.Order)
        If Not webClientOrder Is Nothing Then
            _logger.LogTrace("IT.OrderDomainService", "CancelOrder", String.Format("User initiated cancel of order {0}", webClientOrder.UserId))
        Else
            _logger.LogTrace("IT.OrderDomainService", "CancelOrder", "User initiated cancel of null order")
            order = Nothing
            Exit Sub
        End If

        Dim outcome As String = Nothing
        If Not webClientOrder.Cancel(outcome) Then
            _logger.LogMessage(String.Format("Could not cancel the order, probably could not contact cinema. Order moved for cancelling when cinema comes back online. Outcome: {0}", outcome))

            If Not webClientOrder.MoveOrderForCancelling(outcome) Then
                Throw New Exception(String.Format("There was not only a problem cancelling your order (cinema may be unreachable) but there was also a problem moving your order for cancelling later on and deleting it. Technical personnel will be needed before this user can carry on with sales. Outcome: {0}", outcome))
            End If
        End If

        webClientOrder.CurrentSessionID = ""
        order = Nothing
    End Sub

    Public Function ResetOrderForNewSession(webClientOrder As Order, ByRef order As Vista.Connect.Order) As ExpiredSessionRemovalStatus
        ' With no fuller order there is nothing to reset, so no sessions are reported expired.
        If order Is Nothing Then
            Return ExpiredSessionRemovalStatus.NoneExpired
        End If

        ' Orders that can't hold several sessions, because configuration disallows it or because
        ' they are online shop orders, are always cancelled. Both paths that cancel leave the
        ' function without an explicit status, so it returns the enum's default value.
        If _appConfigurationService.AllowMultiSessionOrders AndAlso Not order.IsOnlineShopOrder Then
            ' An order without a LastUpdatedTime skips the time check and goes straight to session
            ' removal.
            If order.LastUpdatedTime.HasValue Then
                Dim ticketTracker = New OrderTimeTracker() With {.TimeLimit = _appConfigurationService.OrderTimeLimitInSeconds}
                ticketTracker.StartTime = order.LastUpdatedTime.Value
                If Not ticketTracker.HasTimeLeft Then
                    CancelOrder(webClientOrder, order)
                    Exit Function
                End If
            End If

            Return RemoveAnyExpiredSessions(webClientOrder, order)
        Else
            CancelOrder(webClientOrder, order)
        End If

    End Function

    Public Function RemoveAnyExpiredSessions(webClientOrder As Order, ByRef order As Vista.Connect.Order) As ExpiredSessionRemovalStatus
        Dim sessionsToRemove As List(Of Integer) = New List(Of Integer)

        Dim sessionRemovalStatus = ExpiredSessionRemovalStatus.NoneExpired
        Dim orderHasChanged As Boolean = False

        Dim sessionItem As Session
        ' Sessions are walked from the end because the count check below expects CancelSession to
        ' shrink Sessions, and counting down keeps the indexes still to visit valid. A session has
        ' expired when its time is before now shifted by its server offset: with an offset of 60
        ' minutes at 10:00, a session at 10:30 is earlier than 11:00 and is cancelled.
        For sessionIndex As Integer = webClientOrder.Sessions.Count - 1 To 0 Step -1
            sessionItem = webClientOrder.Sessions(sessionIndex)
            If sessionItem.SessionTime < DateAdd(DateInterval.Minute, sessionItem.ServerOffsetInMins, Now) Then 'Cancel any expired sessions
                Dim outcome As String
                webClientOrder.CancelSession(sessionItem.SessionId, False, outcome)
                sessionsToRemove.Add(sessionItem.SessionId)

                ' Removing the last session cancels the whole order and reports OrderExpired;
                ' clearing orderHasChanged means nothing is persisted afterwards.
                If webClientOrder.Sessions.Count = 0 Then ' We've just removed the last session, so cancel the order.
                    CancelOrder(webClientOrder, order)
                    orderHasChanged = False
                    sessionRemovalStatus = ExpiredSessionRemovalStatus.OrderExpired
                Else
                    orderHasChanged = True
                    sessionRemovalStatus = ExpiredSessionRemovalStatus.SessionExpired
                End If
            End If
        Next

        Dim concItem As Concession
        Dim saveOutcome As String
        ' Concessions tied to each removed session ID are deleted, walking backwards so RemoveAt
        ' doesn't shift the indexes still to visit; each concession's session ID is converted with
        ' CInt for the comparison.
        For Each sessionToRemove In sessionsToRemove
            For conIndex As Integer = webClientOrder.Concessions.Count - 1 To 0 Step -1
                concItem = webClientOrder.Concessions(conIndex)
                If CInt(concItem.SessionID) = sessionToRemove Then
                    'Delete this Concession from the Order, as its not required anymore
                    webClientOrder.Concessions.RemoveAt(conIndex)
                End If
            Next
        Next

        ' The order is saved only when a session was removed while others remain; a failed save
        ' throws with the save outcome.
        If orderHasChanged AndAlso Not webClientOrder.PersistOrder(saveOutcome) Then
            Throw New Exception(String.Format("Error occured saving order: {0}", saveOutcome))
        End If

        Return sessionRemovalStatus

    End Function

End Class
