' Stand-in for the SMS provider assembly that appSetting BarcodeProviderDLL names (the site loads <name>.dll and calls
' <name>.Sender.Execute): with BarcodeProviderDLL "Vista" this class is it. Each SMS is written to a file in the
' outbox folder App_Data/Sms beside the mail pickup folder.

Public Class Sender

    ''' <summary>Writes the SMS (MobileNumber, SMSBodyText, BookingNumber...) to the outbox; False without a number or text.</summary>
    Public Function Execute(parameters As Hashtable, ByRef outcome As String) As Boolean
        Dim number = CStr(parameters("MobileNumber")), body = CStr(parameters("SMSBodyText"))
        If String.IsNullOrEmpty(number) OrElse String.IsNullOrEmpty(body) Then
            outcome = "No mobile number or text."
            Return False
        End If
        Dim outbox = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data", "Sms")
        Directory.CreateDirectory(outbox)
        File.WriteAllText(Path.Combine(outbox, Guid.NewGuid().ToString("N") & ".txt"), "To: " & number & Environment.NewLine & "Booking: " & CStr(parameters("BookingNumber")) & Environment.NewLine & Environment.NewLine & body)
        outcome = "OK"
        Return True
    End Function

End Class
