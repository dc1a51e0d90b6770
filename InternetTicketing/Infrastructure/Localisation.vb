Imports Vista.Web.Language

Namespace Infrastructure.Localisation

    ''' <summary>
    ''' Texts of section [ErrorPage] in the language files.
    ''' </summary>
    Public Class ErrorPage
        Private Shared Function Text(key As String) As String
            Return LanguageManager.GetText("ErrorPage", key)
        End Function

        Public Shared ReadOnly Property Sorry As String
            Get
                Return Text("Sorry")
            End Get
        End Property

        Public Shared ReadOnly Property [Error] As String
            Get
                Return Text("Error")
            End Get
        End Property

        Public Shared ReadOnly Property MaxPaymentAttempts As String
            Get
                Return Text("MaxPaymentAttempts")
            End Get
        End Property

        Public Shared ReadOnly Property SessionNotExist As String
            Get
                Return Text("SessionNotExist")
            End Get
        End Property

        Public Shared ReadOnly Property NoTickets As String
            Get
                Return Text("NoTickets")
            End Get
        End Property

        Public Shared ReadOnly Property ClosedCinema As String
            Get
                Return Text("ClosedCinema")
            End Get
        End Property

        Public Shared ReadOnly Property ClosedSite As String
            Get
                Return Text("ClosedSite")
            End Get
        End Property

        Public Shared ReadOnly Property CreatePdf As String
            Get
                Return Text("CreatePdf")
            End Get
        End Property

        Public Shared ReadOnly Property OrderDeleted As String
            Get
                Return Text("OrderDeleted")
            End Get
        End Property

        Public Shared ReadOnly Property BankError As String
            Get
                Return Text("BankError")
            End Get
        End Property

        Public Shared ReadOnly Property WebError As String
            Get
                Return Text("WebError")
            End Get
        End Property

        Public Shared ReadOnly Property PrePaymentError As String
            Get
                Return Text("PrePaymentError")
            End Get
        End Property

        Public Shared ReadOnly Property CinemaError As String
            Get
                Return Text("CinemaError")
            End Get
        End Property

        Public Shared ReadOnly Property ConnectorCommError As String
            Get
                Return Text("ConnectorCommError")
            End Get
        End Property

        Public Shared ReadOnly Property TryAgain As String
            Get
                Return Text("TryAgain")
            End Get
        End Property

        Public Shared ReadOnly Property ReturnToHomePage As String
            Get
                Return Text("ReturnToHomePage")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Texts of section [Shared] in the language files.
    ''' </summary>
    Public Class [Shared]
        Private Shared Function Text(key As String) As String
            Return LanguageManager.GetText("Shared", key)
        End Function

        Public Shared ReadOnly Property SeatNotAllocated As String
            Get
                Return Text("SeatNotAllocated")
            End Get
        End Property
    End Class

End Namespace
