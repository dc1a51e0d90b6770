' Stand-in for the maker's Vista.Connect.Localisation resources (not available here): only the texts this site uses,
' read from the site's language files (section [Payment]).
Imports Vista.Web.Language

Namespace Connect.Localisation

    Public Class Payment
        Private Shared Function Text(key As String) As String
            Return LanguageManager.GetText("Payment", key)
        End Function

        ''' <summary>{0} is the gateway's reason.</summary>
        Public Shared ReadOnly Property PaymentDeclined As String
            Get
                Return Text("PaymentDeclined")
            End Get
        End Property

        Public Shared ReadOnly Property DuplicatePaymentDetectedError As String
            Get
                Return Text("DuplicatePaymentDetectedError")
            End Get
        End Property

        Public Shared ReadOnly Property PostChargeError As String
            Get
                Return Text("PostChargeError")
            End Get
        End Property

        Public Shared ReadOnly Property PreChargeError As String
            Get
                Return Text("PreChargeError")
            End Get
        End Property

        ''' <summary>{0} is the field's label.</summary>
        Public Shared ReadOnly Property FieldRequired As String
            Get
                Return Text("FieldRequired")
            End Get
        End Property

        Public Shared ReadOnly Property InvalidCardNumber As String
            Get
                Return Text("InvalidCardNumber")
            End Get
        End Property

        Public Shared ReadOnly Property InvalidCardSecurityCode As String
            Get
                Return Text("InvalidCardSecurityCode")
            End Get
        End Property
    End Class

End Namespace
