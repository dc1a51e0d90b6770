' Holds twelve settable month-name strings and maps a Date to the name for its month. The names
' come from whatever the caller assigns, not from the current culture.
Namespace Helpers
    Public Class MonthNames

        Public Property January As String
        Public Property February As String
        Public Property March As String
        Public Property April As String
        Public Property May As String
        Public Property June As String
        Public Property July As String
        Public Property August As String
        Public Property September As String
        Public Property October As String
        Public Property November As String
        Public Property December As String

        ''' <summary>
        ''' Date.Month is always 1 to 12, so Case Else is not reached for any Date, and a month
        ''' whose property was never set returns Nothing.
        ''' </summary>
        Public Function GetMonthNameFromDate(ByVal [date] As Date) As String
            Select Case [date].Month
                Case 1
                    Return January
                Case 2
                    Return February
                Case 3
                    Return March
                Case 4
                    Return April
                Case 5
                    Return May
                Case 6
                    Return June
                Case 7
                    Return July
                Case 8
                    Return August
                Case 9
                    Return September
                Case 10
                    Return October
                Case 11
                    Return November
                Case 12
                    Return December
                Case Else
                    Throw New ArgumentException("Invalid date")
            End Select
        End Function

    End Class
End Namespace
