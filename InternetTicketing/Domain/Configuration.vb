Imports InternetTicketing.Infrastructure.Mobile
Imports Vista.Connect.ThirdPartyMemberTickets

Namespace Domain.Configuration

    Public Interface ICartDisplaySettings
        ReadOnly Property BasketSessionsSortOrder As BasketSessionsSortOrder
    End Interface

    ''' <summary>
    ''' OrderAdded is the fallback whenever the setting is missing or cannot be parsed.
    ''' </summary>
    Public Enum BasketSessionsSortOrder
        OrderAdded
        ShowTimeAscending
    End Enum

    Public Interface IErrorMessageDisplaySettings
        ReadOnly Property DisplayUserFriendlyErrors As Boolean
    End Interface

    ''' <summary>
    ''' How the cart lists the order's sessions: appSetting BasketSessionsSortOrder.
    ''' </summary>
    Public Class CartDisplaySettings
        Implements ICartDisplaySettings

        Public ReadOnly Property BasketSessionsSortOrder As BasketSessionsSortOrder Implements ICartDisplaySettings.BasketSessionsSortOrder
            Get
                Dim order As BasketSessionsSortOrder
                ' A missing setting makes TryParse fail, which gives OrderAdded. The parse is
                ' case-sensitive, so "showtimeascending" also falls back. Numeric text parses as
                ' well: "1" gives ShowTimeAscending.
                Return If([Enum].TryParse(ConfigurationManager.AppSettings("BasketSessionsSortOrder"), order), order, BasketSessionsSortOrder.OrderAdded)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Whether visitors see the reason a server gave for an error: appSetting DisplayUserFriendlyErrors = "Y".
    ''' </summary>
    Public Class ErrorMessageDisplaySettings
        Implements IErrorMessageDisplaySettings

        Public ReadOnly Property DisplayUserFriendlyErrors As Boolean Implements IErrorMessageDisplaySettings.DisplayUserFriendlyErrors
            Get
                ' A missing setting, or any value other than "Y" such as "Yes", leaves the
                ' friendly errors off. The setting is read again on every access.
                Return ConfigurationManager.AppSettings("DisplayUserFriendlyErrors") = "Y"
            End Get
        End Property
    End Class

    Public Class ThirdPartyMemberTicketsSettings
        Implements IThirdPartyMemberTicketsClientSettings
    End Class

    Public Interface IIniSettings
        ReadOnly Property WebServiceWebClientUrl As String
    End Interface

    ''' <summary>
    ''' The ticketing settings of a site instance, from the appSettings.
    ''' </summary>
    Public Class TicketingIniSettings
        Implements IIniSettings

        Private ReadOnly _instance As VistaWebInstance

        Public Sub New(instance As VistaWebInstance)
            _instance = instance
        End Sub

        ''' <summary>
        ''' The base URL of the web-client web services: appSetting WebServiceWebClientUrl.
        ''' </summary>
        Public ReadOnly Property WebServiceWebClientUrl As String Implements IIniSettings.WebServiceWebClientUrl
            Get
                ' Returned as stored, and Nothing when the setting is missing.
                Return ConfigurationManager.AppSettings("WebServiceWebClientUrl")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Whether visitors see the friendly error page instead of the error: appSetting
    ''' DisplayFriendlyErrors = "Y".
    ''' </summary>
    Public Class DebugSettings
        Public ReadOnly Property DisplayFriendyErrors As Boolean
            Get
                ' Read again on each access. A missing setting counts as off.
                Return ConfigurationManager.AppSettings("DisplayFriendlyErrors") = "Y"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The domain dependency module binds this interface to WebSeatingSettings.
    ''' </summary>
    Public Interface IWebSeatingSettings
        ReadOnly Property DisplayWheelchairSeatsAsSold As Boolean
        ReadOnly Property SeatSelectionMode As String
        ReadOnly Property AllowWheelchairSeatPurchase As Boolean
        ReadOnly Property AllowPurchaseOfCompanionSeatWithoutWheelchairSeat As Boolean
        ReadOnly Property WarnWhenPurchasingCompanionSeatWithoutWheelchairSeat As Boolean
        ReadOnly Property CreateLegacyCompanionSeats As Boolean
        ReadOnly Property ShowPlaceHolderSeatStatus As Boolean
    End Interface

    ''' <summary>
    ''' How the seat map behaves, from the appSettings of the same names ("Y" for on).
    ''' </summary>
    Public Class WebSeatingSettings
        Implements IWebSeatingSettings

        ''' <summary>
        ''' Only the exact value "Y" counts as on. A missing setting, "Yes" or "1" all leave the
        ''' switch off. Each property calls this on every access, so nothing is cached here.
        ''' </summary>
        Private Shared Function IsOn(name As String) As Boolean
            Return ConfigurationManager.AppSettings(name) = "Y"
        End Function

        Public ReadOnly Property DisplayWheelchairSeatsAsSold As Boolean Implements IWebSeatingSettings.DisplayWheelchairSeatsAsSold
            Get
                Return IsOn("DisplayWheelchairSeatsAsSold")
            End Get
        End Property

        ''' <summary>"Continuous", or anything else for seats that move within their row.</summary>
        Public ReadOnly Property SeatSelectionMode As String Implements IWebSeatingSettings.SeatSelectionMode
            Get
                ' A missing setting gives "" rather than Nothing, so callers can compare it
                ' without a null check. Anything other than "Continuous", including the empty
                ' value, selects the other mode.
                Return If(ConfigurationManager.AppSettings("SeatSelectionMode"), "")
            End Get
        End Property

        Public ReadOnly Property AllowWheelchairSeatPurchase As Boolean Implements IWebSeatingSettings.AllowWheelchairSeatPurchase
            Get
                Return IsOn("AllowWheelchairSeatPurchase")
            End Get
        End Property

        Public ReadOnly Property AllowPurchaseOfCompanionSeatWithoutWheelchairSeat As Boolean Implements IWebSeatingSettings.AllowPurchaseOfCompanionSeatWithoutWheelchairSeat
            Get
                Return IsOn("AllowPurchaseOfCompanionSeatWithoutWheelchairSeat")
            End Get
        End Property

        Public ReadOnly Property WarnWhenPurchasingCompanionSeatWithoutWheelchairSeat As Boolean Implements IWebSeatingSettings.WarnWhenPurchasingCompanionSeatWithoutWheelchairSeat
            Get
                Return IsOn("WarnWhenPurchasingCompanionSeatWithoutWheelchairSeat")
            End Get
        End Property

        Public ReadOnly Property CreateLegacyCompanionSeats As Boolean Implements IWebSeatingSettings.CreateLegacyCompanionSeats
            Get
                Return IsOn("CreateLegacyCompanionSeats")
            End Get
        End Property

        Public ReadOnly Property ShowPlaceHolderSeatStatus As Boolean Implements IWebSeatingSettings.ShowPlaceHolderSeatStatus
            Get
                Return IsOn("ShowPlaceHolderSeatStatus")
            End Get
        End Property
    End Class

End Namespace
