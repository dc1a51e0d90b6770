' Stand-in for the maker's Vista.Connect.Configuration.Cinema library (not available here): only the types and members this site uses.

Namespace Connect.Configuration.Cinema

    Public Interface ICinemaDisplaySettings
    End Interface

    Public Interface ICinemaPaymentSettings
    End Interface

    Public Class CinemaDisplaySettings
        Implements ICinemaDisplaySettings
    End Class

    Public Class CinemaPaymentSettings
        Implements ICinemaPaymentSettings
    End Class

End Namespace
