Imports Vista.Connect.Services

Namespace Domain.Services

    Public Interface IInternetTicketingConfigurationService
        ReadOnly Property OrderTimeLimitInSeconds As Integer
        ReadOnly Property EnableManualSeatSelection As Boolean
        ReadOnly Property ForceSeatSelection As Boolean
        ReadOnly Property AllowMultiSessionOrders As Boolean
    End Interface

    Public Interface ISalesAvailabilitySecurityOverrideService
        Function IsAdminAccess() As Boolean
    End Interface

    Public Interface ILoyaltyMemberCacheService
    End Interface

    Public Interface ILoyaltyMemberUserSessionCacheService
    End Interface

    Public Interface IUserSessionStateService
    End Interface

    ''' <summary>
    ''' The ticketing site's own settings, from the appSettings of the same names ("Y" for on).
    ''' </summary>
    Public Class InternetTicketingConfigurationService
        Implements IClientApplicationConfigurationService, IInternetTicketingConfigurationService, IClientApplicationIdentifiers

        Private Shared Function IsOn(name As String) As Boolean
            Return ConfigurationManager.AppSettings(name) = "Y"
        End Function

        ''' <summary>
        ''' How long an order may stay unpaid: appSetting OrderTimeLimitInSeconds, 15 minutes when it is missing.
        ''' </summary>
        Public ReadOnly Property OrderTimeLimitInSeconds As Integer Implements IInternetTicketingConfigurationService.OrderTimeLimitInSeconds
            Get
                Dim seconds As Integer
                Return If(Integer.TryParse(ConfigurationManager.AppSettings("OrderTimeLimitInSeconds"), seconds), seconds, 900)
            End Get
        End Property

        Public ReadOnly Property EnableManualSeatSelection As Boolean Implements IInternetTicketingConfigurationService.EnableManualSeatSelection, IClientApplicationConfigurationService.EnableManualSeatSelection
            Get
                Return IsOn("EnableManualSeatSelection")
            End Get
        End Property

        Public ReadOnly Property ForceSeatSelection As Boolean Implements IInternetTicketingConfigurationService.ForceSeatSelection
            Get
                Return IsOn("ForceSeatSelection")
            End Get
        End Property

        Public ReadOnly Property AllowMultiSessionOrders As Boolean Implements IInternetTicketingConfigurationService.AllowMultiSessionOrders
            Get
                Return IsOn("AllowMultiSessionOrders")
            End Get
        End Property

        Public ReadOnly Property EnableSeatFirstOrdering As Boolean Implements IClientApplicationConfigurationService.EnableSeatFirstOrdering
            Get
                Return IsOn("EnableSeatFirstOrdering")
            End Get
        End Property
    End Class

    Public Class LoyaltyMemberUserSessionCacheService
        Implements ILoyaltyMemberUserSessionCacheService
    End Class

    Public Class OrderService
        Implements IOrderService
    End Class

    Public Class SessionLoyaltyMemberCache
        Implements ILoyaltyMemberCacheService
    End Class

    Public Class UserSessionStateService
        Implements IUserSessionStateService
    End Class

End Namespace
