' Gathers posted form fields whose keys start with a given prefix into a dictionary of integers.
Imports System.Collections.Specialized

Public Class FormUtility
    Public Shared Function ParsePostValue(ByVal formValues As NameValueCollection, ByVal keyPrefix As String) As IDictionary(Of String, Integer)
        If formValues Is Nothing Then Return New Dictionary(Of String, Integer)
        ' With prefix "qty_", key "qty_5" posted as "3" gives entry "5" → 3; only the first value
        ' counts and non-numbers give 0.
        Return formValues.AllKeys.Where(Function(k) k.StartsWith(keyPrefix)).ToDictionary(Function(k) k.Substring(keyPrefix.Length), Function(k) TryParse(formValues.GetValues(k).First))
    End Function

    Private Shared Function TryParse(ByVal value As String) As Integer
        Dim result As Integer
        Int32.TryParse(value, result)
        Return result
    End Function
End Class
