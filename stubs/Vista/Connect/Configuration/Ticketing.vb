' Stand-in for the maker's Vista.Connect.Configuration.Ticketing library (not available here): only the types and members this site uses.

Namespace Connect.Configuration.Ticketing

    Public Interface ITicketOrderLimitClientSettings
        ReadOnly Property MaxTicketsPerOrder As Integer
    End Interface

    Public Interface ITicketValidationClientSettings
    End Interface

    ''' <summary>
    ''' The most tickets one order may hold: appSetting MaxTicketsPerOrder, 10 when it is missing.
    ''' </summary>
    Public Class TicketOrderLimitClientSettings
        Implements ITicketOrderLimitClientSettings

        Public ReadOnly Property MaxTicketsPerOrder As Integer Implements ITicketOrderLimitClientSettings.MaxTicketsPerOrder
            Get
                Dim maximum As Integer
                Return If(Integer.TryParse(ConfigurationManager.AppSettings("MaxTicketsPerOrder"), maximum), maximum, 10)
            End Get
        End Property
    End Class

    Public Class TicketValidationClientSettings
        Implements ITicketValidationClientSettings
    End Class

    ''' <summary>
    ''' How ticket fees, which are part of a ticket's price, are shown.
    ''' </summary>
    Public Enum ETicketFeeDisplayMode
        Hidden
        Inclusive
        IncludedSeparateLine
        ShowAtTotalLevel
    End Enum

End Namespace
