Namespace Helpers
    ''' <summary>
    ''' Holds day names set by the caller, typically already localised, the twin of MonthNames.
    ''' </summary>
    Public Class DayNames

        ''' <summary>
        ''' Each name stays Nothing until the caller sets it, and GetDayNameFromDate then returns
        ''' Nothing for that day; nothing here checks or fills them.
        ''' </summary>
        Public Property Sunday As String
        Public Property Monday As String
        Public Property Tuesday As String
        Public Property Wednesday As String
        Public Property Thursday As String
        Public Property Friday As String
        Public Property Saturday As String

        ''' <summary>
        ''' Picks a name by the date's DayOfWeek alone, with no time zone or culture applied: a date
        ''' that falls on a Sunday returns Sunday whatever the current language.
        ''' </summary>
        Public Function GetDayNameFromDate(ByVal [date] As Date) As String
            Select Case [date].DayOfWeek
                Case DayOfWeek.Sunday
                    Return Sunday
                Case DayOfWeek.Monday
                    Return Monday
                Case DayOfWeek.Tuesday
                    Return Tuesday
                Case DayOfWeek.Wednesday
                    Return Wednesday
                Case DayOfWeek.Thursday
                    Return Thursday
                Case DayOfWeek.Friday
                    Return Friday
                ' Date.DayOfWeek is always one of the seven days, so only Saturday reaches this
                ' branch.
                Case Else
                    Return Saturday
            End Select
        End Function

    End Class
End Namespace
