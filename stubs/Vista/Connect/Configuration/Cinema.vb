' Stand-in for the maker's Vista.Connect.Configuration.Cinema library (not available here): only the types and members this site uses.

Namespace Connect.Configuration.Cinema

    Public Interface ICinemaDisplaySettings
        ReadOnly Property IncludeCinOperatorSite As Boolean
    End Interface

    Public Interface ICinemaPaymentSettings
        ReadOnly Property AppendCinemaIdForPayments As Boolean
    End Interface

    ''' <summary>
    ''' Whether the cinema operator's site counts as part of a cinema: appSetting includeCinOperatorSite = "Y".
    ''' </summary>
    Public Class CinemaDisplaySettings
        Implements ICinemaDisplaySettings

        Public ReadOnly Property IncludeCinOperatorSite As Boolean Implements ICinemaDisplaySettings.IncludeCinOperatorSite
            Get
                Return ConfigurationManager.AppSettings("includeCinOperatorSite") = "Y"
            End Get
        End Property
    End Class

    ''' <summary>appSetting AppendCinemaIDForPayments: payments name the cinema after the workstation.</summary>
    Public Class CinemaPaymentSettings
        Implements ICinemaPaymentSettings

        Public ReadOnly Property AppendCinemaIdForPayments As Boolean Implements ICinemaPaymentSettings.AppendCinemaIdForPayments
            Get
                Return ConfigurationManager.AppSettings("AppendCinemaIDForPayments") = "Y"
            End Get
        End Property
    End Class

End Namespace
