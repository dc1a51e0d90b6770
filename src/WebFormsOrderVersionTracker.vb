' Keeps an order's last-updated time in a hidden form field so that it travels with the page
' across postbacks, as an IClientOrderVersionTracker. The constructor writes the field from the
' order only on the first request. Later requests read back whatever value was posted. Both
' directions use the "o" pattern with invariant culture, so a string written by SerializeDate
' parses back with ParseExact.
Imports Vista.Connect
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Globalization

Public Class WebFormsOrderVersionTracker
    Implements IClientOrderVersionTracker
    ''' <summary>
    ''' The "o" pattern writes the full fractional seconds, so no tick precision is lost in the
    ''' round trip.
    ''' </summary>
    Private Const RoundTripDateTimeFormat As String = "o"
    Private ReadOnly _dateOrderChangedInputField As HtmlInputHidden

    Public Sub New(order As Order, dateOrderChangedInputField As HtmlInputHidden, page As Page)
        _dateOrderChangedInputField = dateOrderChangedInputField

        'We notice the first time through (not a postback) to set the last updated time. 
        If order IsNot Nothing AndAlso Not page.IsPostBack Then
            SetClientOrderLastUpdatedTime(order.LastUpdatedTime)
        End If
    End Sub

    Public Function GetClientOrderLastUpdatedTime() As Date? Implements IClientOrderVersionTracker.GetClientOrderLastUpdatedTime
        ' An empty field, either never set or set from a Nothing time, yields Nothing instead of a
        ' parse error.
        If String.IsNullOrEmpty(_dateOrderChangedInputField.Value) Then
            Return Nothing
        End If

        ' A posted value that does not match the "o" pattern throws FormatException.
        Return Date.ParseExact(_dateOrderChangedInputField.Value, RoundTripDateTimeFormat, CultureInfo.InvariantCulture)
    End Function

    Public Sub SetClientOrderLastUpdatedTime(orderLastUpdatedTime As Date?) Implements IClientOrderVersionTracker.SetClientOrderLastUpdatedTime
        Me._dateOrderChangedInputField.Value = SerializeDate(orderLastUpdatedTime)
    End Sub

    Friend Shared Function SerializeDate(lastUpdatedTime As Date?) As String
        If lastUpdatedTime.HasValue Then
            Return lastUpdatedTime.Value.ToString(RoundTripDateTimeFormat, CultureInfo.InvariantCulture)
        End If

        ' The empty string means no time and matches the empty check in
        ' GetClientOrderLastUpdatedTime.
        Return ""
    End Function
End Class
