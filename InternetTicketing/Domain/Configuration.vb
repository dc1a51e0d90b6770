Imports InternetTicketing.Infrastructure.Mobile
Imports Vista.Connect.ThirdPartyMemberTickets

Namespace Domain.Configuration

    Public Interface ICartDisplaySettings
    End Interface

    Public Interface IErrorMessageDisplaySettings
        ReadOnly Property DisplayUserFriendlyErrors As Boolean
    End Interface

    Public Class CartDisplaySettings
        Implements ICartDisplaySettings
    End Class

    ''' <summary>
    ''' Whether visitors see the reason a server gave for an error: appSetting DisplayUserFriendlyErrors = "Y".
    ''' </summary>
    Public Class ErrorMessageDisplaySettings
        Implements IErrorMessageDisplaySettings

        Public ReadOnly Property DisplayUserFriendlyErrors As Boolean Implements IErrorMessageDisplaySettings.DisplayUserFriendlyErrors
            Get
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
                Return ConfigurationManager.AppSettings("DisplayFriendlyErrors") = "Y"
            End Get
        End Property
    End Class

End Namespace
