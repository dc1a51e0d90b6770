Imports System.Configuration
Imports System.Net.Mail
Imports System.Text
Imports System.Web
Imports System.Web.Mvc
Imports Vista.Connect.WebClient
Imports Vista.ServiceLocation
Imports Vista.Connect.Services
Imports Ninject
Imports Vista.Web
Imports norraNix.Helpers

''' <summary>
''' Shared helpers used by the booking pages. The connection string, debug flag and cached texts
''' live in HttpApplicationState and are shared by all requests.
''' </summary>
Public Class visUtilities

    Private Const className As String = "visUtilities"

    ''' <summary>
    ''' GetOrderSummaryURL sends the integer values as the cartMessage query parameter, so inserting
    ''' or reordering members changes what existing links mean. E.g. CART_ORDER_EXPIRED is 10.
    ''' </summary>
    Public Enum CartMessage
        CART_OK
        CART_ORDER_CANCELLED
        CART_PAYMENT_IN_PROGRESS
        CART_CINEMA_NOT_IN_ORDER
        CART_SESSION_CANCELLED
        CART_ORDER_MODIFIED
        CART_GENERAL_ERROR
        CART_REQUIRES_LOYALTY
        CART_ORDER_MODIFIED_RECONFIRM
        NO_CART_GENERAL_ERROR
        CART_ORDER_EXPIRED
        PaymentStarted = CART_PAYMENT_IN_PROGRESS
        OrderChanged = CART_ORDER_MODIFIED
        OrderExpired = CART_ORDER_EXPIRED
        OrderTimedOut = CART_ORDER_EXPIRED
        UnexpectedError = CART_GENERAL_ERROR
        CheckPointsBalance = CART_REQUIRES_LOYALTY
    End Enum

    ''' <summary>
    ''' Each value selects a template folder in BuildEmailBody. The numbers are explicit, so they
    ''' stay fixed if members are reordered.
    ''' </summary>
    Public Enum EmailType
        REGISTER_ACTIVATE = 1
        PWD_REMINDER = 2
        ORDER_CONFIRM = 3
        LOYALTY_CREATE = 4
        ID_REMINDER = 5
        REWARD_CONFIRMATION = 6
        LOYALTY_ACTIVATE = 7
        RESEND_LOYALTY_ACTIVATION = 8
        LOYALTY_VERIFY_NEW_EMAIL = 9
        ORDER_CONFIRM_COMPONENT_HEADER = 10
        ORDER_CONFIRM_COMPONENT_BODY = 11
        ORDER_CONFIRM_COMPONENT_FOOTER = 12
        GIFTSTORE_CONFIRM_MAIN = 13
        GIFTSTORE_CONFIRM_ITEM = 14
        GIFTSTORE_CONFIRM_PICKUP = 15
        GIFTSTORE_CONFIRM_DELIVERY = 16
    End Enum

    Enum DateDisplayFormat
        STANDARD
        HISTORICAL
        LOYALTY
    End Enum

    Friend Enum SessionSeating
        FREE_SEATING
        ALLOCATED_OK
        ALLOCATED_CANT_GROUP
    End Enum

    ''' <summary>
    ''' Return True when v1 must be placed after v2; DoSort swaps on True.
    ''' </summary>
    Public Delegate Function Compare(ByVal v1 As Object, ByVal v2 As Object) As Boolean

    Public Const CNN_VISTAIT As String = "ConnectionStringVISTAIT"
    Public Const DEBUG_LOGGING As String = "DebugLogging"

    ''' <summary>
    ''' Win32 INI reader, wide-character version. Declare passes the String so that what the API
    ''' writes into lpReturnedString comes back to ReadText.
    ''' </summary>
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Reads the value SetConnectString stored, and returns "" until SetConnectString has run.
    ''' </summary>
    Public Shared Function GetConnectString() As String

        Dim objHttpApp As HttpApplicationState

        objHttpApp = HttpContext.Current.Application

        If objHttpApp Is Nothing Then
            Return ""
        Else
            Return Nz(objHttpApp.Item(CNN_VISTAIT), "")
        End If

    End Function

    Public Shared Function GetDBAppId() As String
        Return InternetTicketing.Domain.InternetTicketingApplication.DatabaseAppId
    End Function


    ''' <summary>
    ''' Returns "N" until SetDebugLogFlag has stored a value.
    ''' </summary>
    Public Shared Function GetDebugLogFlag() As String

        Dim objHttpApp As HttpApplicationState

        objHttpApp = HttpContext.Current.Application

        If objHttpApp Is Nothing Then
            Return "N"
        Else
            Return Nz(objHttpApp.Item(DEBUG_LOGGING), "N")
        End If

    End Function

    ''' <summary>
    ''' Get the dual language mode setting 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDualLanguageMode() As String

        Dim strDualLangMode As String

        ' Returned as configured. Callers compare it with "Y" exactly, so any other value,
        ' including "y", means single-language mode.
        strDualLangMode = Nz(ConfigurationManager.AppSettings("DualLanguageMode"), "N")

        Return strDualLangMode

    End Function


    ''' <summary>
    ''' Instantiate a DataServices object and return it to the calling code
    ''' </summary>
    Public Shared Function GetDataServices() As DataServices

        ' Each call creates a new instance; callers in this class Dispose it in a Finally.
        Return New DataServices(GetDBAppId, GetConnectString)

    End Function

    ''' <summary>
    ''' Instantiate a Order object and return it to the calling code
    ''' </summary>
    Public Shared Function GetOrder(ByVal SessionId As String, ByRef Outcome As String) As Vista.Connect.WebClient.Order

        Return New Vista.Connect.WebClient.Order(SessionId,
                                                 GetDBAppId(), Outcome, GetConnectString, GetDebugLogFlag, False)
    End Function


    ''' <summary>
    ''' Copies the appSettings key ConnectionStringVISTAIT into application state; a missing key
    ''' stores "".
    ''' </summary>
    Public Shared Sub SetConnectString()

        Dim objHttpApp As HttpApplicationState
        objHttpApp = HttpContext.Current.Application

        If (objHttpApp IsNot Nothing) Then

            If (ConfigurationManager.AppSettings(CNN_VISTAIT) <> "") Then
                objHttpApp.Item(CNN_VISTAIT) = ConfigurationManager.AppSettings(CNN_VISTAIT)
            Else
                objHttpApp.Item(CNN_VISTAIT) = ""
            End If

        End If

    End Sub


    ''' <summary>
    ''' A missing or empty DebugLogging setting stores "N".
    ''' </summary>
    Public Shared Sub SetDebugLogFlag()

        Dim objHttpApp As HttpApplicationState
        objHttpApp = HttpContext.Current.Application

        If (objHttpApp IsNot Nothing) Then

            If (ConfigurationManager.AppSettings(DEBUG_LOGGING) <> "") Then
                objHttpApp.Item(DEBUG_LOGGING) = ConfigurationManager.AppSettings(DEBUG_LOGGING)
            Else
                objHttpApp.Item(DEBUG_LOGGING) = "N"
            End If

        End If
    End Sub


    ''' <summary>
    ''' Language "2" reads the alternate names; any other value, including Nothing, reads the
    ''' primary ones.
    ''' </summary>
    Public Shared Function GetDayName(ByVal DateToConvert As DateTime, ByVal Language As String) As String

        Dim objDayNames As DayNames
        Dim isPrimaryLang As Boolean

        ' Get language to read from config file
        isPrimaryLang = Not (Language = "2")

        ' Get class containing the day names
        objDayNames = GetDayNames(isPrimaryLang)

        ' Find the day name corresponding to the given date
        Return objDayNames.GetDayNameFromDate(DateToConvert)

    End Function


    ''' <summary>
    ''' The names go through ReadText, so they come from the cache when CacheTextStrings is on; a
    ''' missing name is "".
    ''' </summary>
    Public Shared Function GetDayNames(ByVal isPrimaryLang As Boolean) As DayNames

        Dim Language As Object
        Dim objDayNames As New DayNames


        ' Get language to read from config file
        Language = IIf(isPrimaryLang, "1", "2")

        objDayNames.Sunday = ReadText(className, Language, "txtSunday", "")
        objDayNames.Monday = ReadText(className, Language, "txtMonday", "")
        objDayNames.Tuesday = ReadText(className, Language, "txtTuesday", "")
        objDayNames.Wednesday = ReadText(className, Language, "txtWednesday", "")
        objDayNames.Thursday = ReadText(className, Language, "txtThursday", "")
        objDayNames.Friday = ReadText(className, Language, "txtFriday", "")
        objDayNames.Saturday = ReadText(className, Language, "txtSaturday", "")

        Return objDayNames

    End Function


    Public Shared Function GetMonthNames(ByVal isPrimaryLang As Boolean) As MonthNames

        Dim Language As Object
        Dim objMonthNames As New MonthNames

        ' Get language to read from config file
        Language = IIf(isPrimaryLang, "1", "2")

        ' Get month names
        objMonthNames.January = ReadText(className, Language, "txtJanuary", "")
        objMonthNames.February = ReadText(className, Language, "txtFebruary", "")
        objMonthNames.March = ReadText(className, Language, "txtMarch", "")
        objMonthNames.April = ReadText(className, Language, "txtApril", "")
        objMonthNames.May = ReadText(className, Language, "txtMay", "")
        objMonthNames.June = ReadText(className, Language, "txtJune", "")
        objMonthNames.July = ReadText(className, Language, "txtJuly", "")
        objMonthNames.August = ReadText(className, Language, "txtAugust", "")
        objMonthNames.September = ReadText(className, Language, "txtSeptember", "")
        objMonthNames.October = ReadText(className, Language, "txtOctober", "")
        objMonthNames.November = ReadText(className, Language, "txtNovember", "")
        objMonthNames.December = ReadText(className, Language, "txtDecember", "")

        Return objMonthNames

    End Function

    ''' <summary>
    ''' Both services are resolved from the Ninject kernel in DependencyModule on every call.
    ''' </summary>
    Public Shared Function GetFormattingService(Optional isPrimaryLang As Boolean = True) As IFormattingService

        Return DependencyModule.Kernel.Get(Of IFormattingService)()

    End Function

    Public Shared Function GetConfigurationService() As IConfigurationService

        Return DependencyModule.Kernel.Get(Of IConfigurationService)()

    End Function


    ''' <summary>
    ''' Looks up sKey in section sSection of UserLang.txt, or UserLangAlt.txt for language "2", in
    ''' the application base folder. If the user file has no value or a blank one, SystemLang.txt
    ''' supplies it; that file serves both languages. A literal \n in a value becomes CR/LF. With
    ''' CacheTextStrings on, results are kept application-wide under "section\language\key", so
    ''' edits to the files are not seen while a value stays cached.
    ''' </summary>
    Public Shared Function ReadText(ByVal sSection As String, ByVal sLanguage As String, ByVal sKey As String, Optional ByVal sDefault As String = "") As String

        Dim lpReturnedValue As String = ""
        Dim RetLen As Long = 0
        Dim sUserFile As String
        Dim sSysFile As String = ""

        Dim iClosingSpaces As Integer = 0
        Dim sDisplay As String = ""

        Dim TextKey As String
        Dim FoundInCache As String
        Dim StringResult As String

        ReadText = ""

        ' create key for cache
        TextKey = sSection & "\" & sLanguage & "\" & sKey
        FoundInCache = ""
        Try

            ' check if processing is set to use caching
            If visConfigSettings.CacheTextStrings Then

                ' use caching - look for existing value
                FoundInCache = ReadCachedText(TextKey)

                ' check if found - else read from file
                If (FoundInCache <> "") Then
                    ReadText = FoundInCache
                    Exit Function
                End If

            End If

            ' not found in cache - continue reading from file
            lpReturnedValue = Space(8000)

            sUserFile = System.AppDomain.CurrentDomain.BaseDirectory
            sSysFile = sUserFile & "SystemLang.txt"

            ' Only language "2" selects the alternate user file; any other number uses
            ' UserLang.txt.
            If CDbl(sLanguage) = 2 Then
                sUserFile = sUserFile & "UserLangAlt.txt"
            Else
                sUserFile = sUserFile & "UserLang.txt"
            End If

            ' The buffer holds 8000 spaces for the API to write into, and longer values are cut to
            ' fit. The return value is the number of characters copied, 0 when the key is absent.
            RetLen = GetPrivateProfileString(sSection, sKey, "", lpReturnedValue, lpReturnedValue.Length, sUserFile)
            ' A blank value in the user file counts as missing, so the system file is consulted.
            If RetLen = 0 Or lpReturnedValue.ToString.Trim.Length = 0 Then
                If sSysFile = "" Then
                    ReadText = sDefault
                    Exit Function
                Else
                    RetLen = GetPrivateProfileString(sSection, sKey, "", lpReturnedValue, lpReturnedValue.Length, sSysFile)

                    lpReturnedValue = lpReturnedValue.ToString.Trim

                    Try
                        ' Drops the last character left after trimming. When nothing is left, Left
                        ' gets a length of -1 and throws; the catch keeps the empty string.
                        iClosingSpaces = Len(lpReturnedValue)
                        lpReturnedValue = Left(lpReturnedValue, iClosingSpaces - 1)
                    Catch
                        ' left get error if string only had blanks
                    End Try

                    ' sDefault is used only when neither file has a value.
                    If lpReturnedValue.Length = 0 Then
                        ' User file exists but entry missing - use default
                        lpReturnedValue = sDefault
                    End If

                    ' replace marker text with Cr/Lf characters
                    StringResult = lpReturnedValue.Replace("\n", vbCrLf)

                End If

            Else
                lpReturnedValue = lpReturnedValue.ToString.Trim

                Try
                    iClosingSpaces = Len(lpReturnedValue)
                    lpReturnedValue = Left(lpReturnedValue, iClosingSpaces - 1)
                Catch
                    ' left get error if string only had blanks
                End Try

                ' replace marker text with Cr/Lf characters
                StringResult = lpReturnedValue.Replace("\n", vbCrLf)

            End If

            ' Add textvalue to cache if using cache
            If visConfigSettings.CacheTextStrings Then
                ' An empty result is stored too, but ReadCachedText treats "" as a miss, so such
                ' keys are read from file on every call.
                WriteCachedText(TextKey, StringResult)
            End If

            ' return text from file read
            ReadText = StringResult

        Catch
            ' Any exception, including a sLanguage that is not numeric, returns "" rather than
            ' sDefault.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Application state is shared by all users, so one entry serves every request.
    ''' </summary>
    Private Shared Function ReadCachedText(ByVal TextKey As String) As String
        Dim objHttpApp As HttpApplicationState
        objHttpApp = HttpContext.Current.Application

        If objHttpApp Is Nothing Then
            Return ""
        Else
            Return Nz(objHttpApp.Item(TextKey), "")
        End If


    End Function

    Private Shared Sub WriteCachedText(ByVal TextKey As String, ByVal TextValue As String)

        Dim objHttpApp As HttpApplicationState
        objHttpApp = HttpContext.Current.Application

        If objHttpApp Is Nothing Then
            Exit Sub
        Else
            objHttpApp.Item(TextKey) = TextValue

        End If

    End Sub

    Public Shared Function GetMonthName(ByVal DateToConvert As DateTime, ByVal Language As String) As String

        Dim objMonthNames As MonthNames
        Dim isPrimaryLang As Boolean

        ' Language "2" is the alternate language, anything else the primary language
        isPrimaryLang = Not (Language = "2")

        ' Get class containing the month names
        objMonthNames = GetMonthNames(isPrimaryLang)

        ' Find the month name corresponding to the given date
        Return objMonthNames.GetMonthNameFromDate(DateToConvert)

    End Function

    ''' <summary>
    ''' Sort array using delegate passed by calling routine.
    ''' Delegate compares two array entries passed to it and returns true if the first enetry
    ''' should be greater than the second.
    ''' </summary>
    ''' <param name="theData"></param>
    ''' <param name="GreaterThan"></param>
    ''' <remarks></remarks>
    Public Shared Sub DoSort(ByVal theData() As Object, ByVal GreaterThan As Compare)

        Dim lngBot As Integer = 0
        ' UBound of an empty array is -1, so neither loop runs; a Nothing array throws here.
        Dim lngTop As Integer = UBound(theData)

        Dim lngIndex As Integer
        Dim lngIndex2 As Integer
        Dim lngTemp As Object

        ' Note - this is a simple exchange sort, not an efficient sort. Good for small arrays.
        ' A more efficient sort must be used for longer arrays.

        For lngIndex = lngBot To lngTop
            For lngIndex2 = (lngIndex + 1) To lngTop
                ' Swaps whenever the earlier entry is greater, so the array ends in ascending
                ' order. This takes n(n-1)/2 comparisons, e.g. 45 for 10 seats.
                If GreaterThan(theData(lngIndex), theData(lngIndex2)) Then
                    lngTemp = theData(lngIndex)
                    theData(lngIndex) = theData(lngIndex2)
                    theData(lngIndex2) = lngTemp
                End If
            Next lngIndex2
        Next lngIndex

    End Sub

    ''' <summary>
    ''' Delegate passed to array sort routine visUtilities.DoSort.
    ''' Receives array entries in the order in which they appear in the array.
    ''' Seats can be either strings or objects so must handle both. In both cases, we use the "Row" and
    ''' "Seat No" to compare the seats.
    ''' Seat numbers are alphanumeric so convert to numbers before comparing if need be.
    ''' </summary>
    ''' <param name="Seat1"></param>
    ''' <param name="Seat2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CompareSeats(ByVal Seat1 As Object, ByVal Seat2 As Object) As Boolean

        Dim RowID1 As String
        Dim RowID2 As String
        Dim SeatNo1 As Integer
        Dim SeatNo2 As Integer

        Dim SeatRow1 As OrderedSeat
        Dim SeatRow2 As OrderedSeat

        ' Returns True when Seat1 belongs after Seat2. Pairs of mixed or other types fall through
        ' to the default False, so DoSort never swaps them.
        If TypeOf (Seat1) Is String AndAlso TypeOf (Seat2) Is String Then

            RowID1 = CStr(Seat1)
            RowID2 = CStr(Seat2)

            ' Extract row letter and convert remaining numbers to an integer
            Dim LeftChar1 As String = Left(RowID1, 1)
            Dim LeftChar2 As String = Left(RowID2, 1)
            ' For strings the first character is the row, and the rest must convert to an Integer
            ' or the conversion throws. "A12" vs "A3" compares 12 > 3 and returns True; "B1" vs
            ' "A9" compares rows only and returns True.
            If LeftChar1 = LeftChar2 Then

                ' If row is the same compare seat number
                SeatNo1 = Mid(RowID1, 2, Len(RowID1) - 1)
                SeatNo2 = Mid(RowID2, 2, Len(RowID2) - 1)
                Return SeatNo1 > SeatNo2
            Else
                Return (LeftChar1 > LeftChar2)
            End If

        ElseIf TypeOf (Seat1) Is OrderedSeat AndAlso TypeOf (Seat2) Is OrderedSeat Then
            SeatRow1 = Seat1
            SeatRow2 = Seat2

            ' Extract row letter and convert remaining numbers to an integer
            RowID1 = SeatRow1.RowID
            RowID2 = SeatRow2.RowID
            If RowID1 = RowID2 Then
                RowID1 = SeatRow1.SeatID
                RowID2 = SeatRow2.SeatID
                ' Seat IDs are compared as numbers only when both are numeric, so "10" sorts after
                ' "9". When either is text both are compared as strings, where "10" comes before
                ' "9".
                If IsNumeric(RowID1) AndAlso IsNumeric(RowID2) Then
                    ' If row is the same compare seat number
                    Return CInt(RowID1) > CInt(RowID2)
                Else
                    ' Seat numbers are strings (e.g. "wheelchair A", "wheelchair B")
                    ' Just compare as strings
                    Return (RowID1 > RowID2)
                End If
            Else
                Return (RowID1 > RowID2)
            End If

        End If

    End Function

    ''' <summary>
    ''' Function returns "InputData" unless this data has the DBNull.Value or a zero length
    ''' string in which case the function returns "DefaultValue".
    ''' </summary>
    ''' <param name="InputData"></param>
    ''' <param name="DefaultValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Nz(ByVal InputData As Object, ByVal DefaultValue As Object) As Object

        Dim strType As String

        ' Check for empty data
        If InputData Is Nothing Then
            Return DefaultValue
        End If

        ' Check for a DB null
        If InputData Is DBNull.Value Then
            Return DefaultValue
        End If

        ' Check for a zero length string
        If TypeOf InputData Is String Then
            If InputData = "" Then
                Return DefaultValue
            End If
        End If

        strType = UCase(TypeName(InputData))

        Select Case strType
            Case "STRING", "CHAR"
                If InputData = "" Then
                    Return DefaultValue
                End If
        End Select

        Return InputData

    End Function


    ''' <summary>
    ''' The amount is in cents, e.g. 1250 for 12.50.
    ''' </summary>
    Public Shared Function FormatCcy(ByVal InputValueInCents As Int64) As String

        Return GetFormattingService(True).FormatCurrency(InputValueInCents, True, Nothing, True)

    End Function

    Public Shared Function FormatLtyPoints(ByVal Points As Decimal) As String

        Dim intDecimalPlaces As Integer
        ' A missing LoyaltyPointsDecimals converts to 0 decimal places; a non-numeric value
        ' throws.
        intDecimalPlaces = ConfigurationManager.AppSettings("LoyaltyPointsDecimals")

        Return GetFormattingService(True).FormatLtyPoints(Points, intDecimalPlaces)

    End Function

    Public Shared Function FormatTime(ByVal DateToFormat As DateTime) As String

        ' Format date and return formatted string to caller

        Return GetFormattingService(True).FormatTime(DateToFormat)

    End Function

    Public Shared Function ValidateEmail(ByVal Email As String) As Boolean

        Dim objCharCurr As Char
        Dim lngPos As Integer = 0
        Dim lngPosLastPeriod As Integer = 0
        Dim lngPosAtsign As Integer = 0
        Dim Success As Boolean = True

        Try

            ' Each email address must have the following format -
            ' <str>@<str>.<str>

            ' Must be one, and only one, @ sign. No spaces anywhere

            For Each objCharCurr In Email
                lngPos = lngPos + 1
                If objCharCurr.ToString = " " AndAlso lngPos > 1 Then
                    Success = False
                    Exit Function
                End If
                If objCharCurr.ToString = "." Then
                    ' Must not be first character or at end of string
                    If lngPos = 1 Then
                        Success = False
                        Exit Function
                    End If
                    If lngPosLastPeriod = lngPos - 1 Then
                        ' Don't allow consecutive @ or . characters
                        Success = False
                        Exit Function
                    End If
                    If lngPosAtsign = lngPos - 1 Then
                        ' Don't allow @ followed by . character
                        Success = False
                        Exit Function
                    End If
                    lngPosLastPeriod = lngPos
                End If
                If objCharCurr.ToString = "@" Then
                    ' Must not be first character or at end of string
                    If lngPos = 1 Then
                        Success = False
                        Exit Function
                    End If
                    If lngPosAtsign <> 0 Then
                        ' Don't allow second @ sign
                        Success = False
                        Exit Function
                    End If
                    If lngPosLastPeriod = lngPos - 1 Then
                        ' Don't allow . followed by @
                        Success = False
                        Exit Function
                    End If
                    lngPosAtsign = lngPos
                End If
            Next objCharCurr

            ' objCharCurr still holds the last character after the loop.
            If objCharCurr.ToString = "." Or objCharCurr.ToString = "@" Then
                ' Won't be caught if last character in calling string
                Success = False
                Exit Function
            End If

            If lngPosLastPeriod < lngPosAtsign Then
                ' . before @ - won't be in valid email
                Success = False
                Exit Function
            End If

            If lngPosAtsign = 0 Or lngPosLastPeriod = 0 Then
                ' Mandatory part of email not included
                Success = False
                Exit Function
            End If

        Catch ex As Exception

            Return False

        Finally
            ' Every Exit Function above passes through here, so the result is whatever Success
            ' holds at exit.
            ValidateEmail = Success

        End Try

    End Function

    ''' <summary>
    ''' Sends with at most one file attachment; a null or empty path sends none.
    ''' </summary>
    Friend Shared Function SendMail(ByVal AttachmentFilePath As String, _
                             ByVal EmailSubject As String, ByVal EmailBody As String, _
                             ByVal EmailToAddress As String, ByVal EmailFromAddress As String, _
                             ByVal EmailFromAddressDisplayName As String) As Boolean
        If String.IsNullOrEmpty(AttachmentFilePath) Then
            Return SendMail(EmailSubject, EmailBody, EmailToAddress, EmailFromAddress, EmailFromAddressDisplayName, New List(Of Attachment)())
        Else
            Return SendMail(EmailSubject, EmailBody, EmailToAddress, EmailFromAddress, EmailFromAddressDisplayName, New List(Of Attachment) From {New Attachment(AttachmentFilePath)})
        End If
    End Function

    ''' <summary>
    ''' Returns False and logs instead of throwing when anything fails. The body is always sent as
    ''' UTF-8 HTML, so line breaks in plain text are not shown.
    ''' </summary>
    Friend Shared Function SendMail(ByVal EmailSubject As String, ByVal EmailBody As String, _
                             ByVal EmailToAddress As String, ByVal EmailFromAddress As String, _
                             ByVal EmailFromAddressDisplayName As String, ByVal Attachments As IEnumerable(Of Attachment)) As Boolean

        ' Sends email to email address given in EmailToAddress

        ' Create mail object, build mail message 
        Dim objMailMessage As MailMessage
        Dim objMailClient As SmtpClient

        Dim Success As Boolean = False

        Try
            objMailClient = New SmtpClient(GetConfigurationService.SmtpServer)
            ' Mono's SmtpClient does not take the mail settings' pickup folder, which is a folder of the site's.
            Dim smtpSettings = DirectCast(ConfigurationManager.GetSection("system.net/mailSettings/smtp"), Net.Configuration.SmtpSection)
            If smtpSettings IsNot Nothing AndAlso smtpSettings.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory Then
                objMailClient.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                objMailClient.PickupDirectoryLocation = IO.Directory.CreateDirectory(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, smtpSettings.SpecifiedPickupDirectory.PickupDirectoryLocation)).FullName
            End If
            objMailMessage = New MailMessage(EmailFromAddress, EmailToAddress, EmailSubject, EmailBody)
            objMailMessage.IsBodyHtml = True
            objMailMessage.BodyEncoding = System.Text.Encoding.UTF8

            If Attachments IsNot Nothing AndAlso Attachments.Count > 0 Then

                For Each objAttachment As Attachment In Attachments
                    objMailMessage.Attachments.Add(objAttachment)
                Next

            End If

            objMailClient.Send(objMailMessage)

            Success = True

        Catch ex As Exception

            ' The header variant needs both objects. If creating the client or the message threw,
            ' only the short message is logged. With WriteEmailHeaderToLog = Y the full body goes
            ' to the log.
            If Nz(ConfigurationManager.AppSettings("WriteEmailHeaderToLog"), "N") = "Y" AndAlso objMailClient IsNot Nothing AndAlso objMailMessage IsNot Nothing Then

                LogError(0, "Problem sending email to " & EmailToAddress & vbCrLf & "ErrorMessage: " & ex.Message.ToString & vbCrLf & _
                            "Email header contents:" & vbCrLf & "To: " & vbTab & vbTab & objMailMessage.To.ToString & vbCrLf & _
                            "From: " & vbTab & vbTab & objMailMessage.From.ToString & vbCrLf & _
                            "Subject: " & vbTab & objMailMessage.Subject & vbCrLf & _
                            "SMTP Server: " & vbTab & objMailClient.Host & vbCrLf & _
                            "Body: " & vbTab & objMailMessage.Body, "visUtilities:SendMail")

            Else

                LogError(0, "Problem sending email to " & EmailToAddress & vbCrLf & "ErrorMessage: " & ex.Message.ToString, "visUtilities:SendMail")

            End If
        Finally
            If objMailClient IsNot Nothing Then objMailClient.Dispose()
            SendMail = Success

        End Try

    End Function

    ''' <summary>
    ''' Failures inside the Try are swallowed, including when no ILogger is registered with the MVC
    ''' DependencyResolver.
    ''' </summary>
    Friend Shared Sub LogError(ByVal ErrNumber As Integer, _
                        ByVal ErrMsg As String, _
                        ByVal ErrSource As String)

        ' Validation - if failure, message is assembled before call to here as
        ' insufficient data to call the vista routine, which will look up
        ' the text based on the screen processing language. If the language code
        ' is available from session object, this should be used instead
        Dim ErrDescription As String
        Dim strApplicationVersion As String
        strApplicationVersion = GetExeVersion()

        Dim Msg As String

        Dim logger As Vista.Web.ILogger

        Try
            Msg = Format(Now, "ddd dd MMM yyyy, HH:mm:ss")
            ErrDescription = "visWebClient v" & strApplicationVersion & " date: " & Msg
            ErrDescription = ErrDescription & "Error Encountered in: " & ErrSource & _
                              ". ErrorNo:" & ErrNumber & ": " & ErrMsg

            logger = System.Web.Mvc.DependencyResolver.Current.GetService(Of Vista.Web.ILogger)()
            logger.LogMessage(ErrDescription)

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Version of the file holding this assembly, not of the web host process.
    ''' </summary>
    Friend Shared Function GetExeVersion() As String

        Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(GetExeName())
        Return versionInfo.FileVersion

    End Function


    Friend Shared Function GetExeName() As String
        Return Reflection.Assembly.GetExecutingAssembly().Location
    End Function

    ''' <summary>
    ''' Reads Templates/Email/&lt;type folder&gt;/Lang1 or Lang2/visTemplate.html under the
    ''' application base. Returns Nothing when the file does not exist, and the text read so far if
    ''' reading fails. Lines are joined without line breaks, so text split across two template lines
    ''' runs together.
    ''' </summary>
    Public Shared Function BuildEmailBody(ByVal EmailTemplate As EmailType, ByVal Language As String) As String

        Dim Line As String
        Dim FS As IO.StreamReader
        Dim Content As String
        Dim EmailTemplatePath As String

        Try

            ' Set template path to the folder of the requested email type
            EmailTemplatePath = System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "Templates/Email/"

            Select Case EmailTemplate
                Case EmailType.PWD_REMINDER
                    EmailTemplatePath = EmailTemplatePath & "PasswordReminder/"
                Case EmailType.REGISTER_ACTIVATE
                    EmailTemplatePath = EmailTemplatePath & "SignUpActivation/"
                Case EmailType.ORDER_CONFIRM
                    EmailTemplatePath = EmailTemplatePath & "Confirmation/"
                Case EmailType.LOYALTY_CREATE
                    EmailTemplatePath = EmailTemplatePath & "LoyaltyCreate/"
                Case EmailType.ID_REMINDER
                    EmailTemplatePath = EmailTemplatePath & "IDReminder/"
                Case EmailType.REWARD_CONFIRMATION
                    EmailTemplatePath = EmailTemplatePath & "RewardConfirmation/"
                Case EmailType.LOYALTY_ACTIVATE
                    EmailTemplatePath = EmailTemplatePath & "LoyaltyActivation/"
                Case EmailType.RESEND_LOYALTY_ACTIVATION
                    EmailTemplatePath = EmailTemplatePath & "ResendLoyaltyActivation/"
                Case EmailType.LOYALTY_VERIFY_NEW_EMAIL
                    EmailTemplatePath = EmailTemplatePath & "LoyaltyVerifyNewEmail/"
                Case EmailType.ORDER_CONFIRM_COMPONENT_HEADER
                    EmailTemplatePath = EmailTemplatePath & "ConfirmationComponent/Header/"
                Case EmailType.ORDER_CONFIRM_COMPONENT_BODY
                    EmailTemplatePath = EmailTemplatePath & "ConfirmationComponent/Body/"
                Case EmailType.ORDER_CONFIRM_COMPONENT_FOOTER
                    EmailTemplatePath = EmailTemplatePath & "ConfirmationComponent/Footer/"
                Case EmailType.GIFTSTORE_CONFIRM_ITEM
                    EmailTemplatePath = EmailTemplatePath & "GiftStoreConfirmation/Item/"
                Case EmailType.GIFTSTORE_CONFIRM_MAIN
                    EmailTemplatePath = EmailTemplatePath & "GiftStoreConfirmation/Main/"
                Case EmailType.GIFTSTORE_CONFIRM_DELIVERY
                    EmailTemplatePath = EmailTemplatePath & "GiftStoreConfirmation/DeliveryInfo/Standard/"
                Case EmailType.GIFTSTORE_CONFIRM_PICKUP
                    EmailTemplatePath = EmailTemplatePath & "GiftStoreConfirmation/DeliveryInfo/Pickup/"
            End Select

            ' Only "2" selects Lang2; every other value uses Lang1.
            If Language = "2" Then
                EmailTemplatePath = EmailTemplatePath & "Lang2/"
            Else
                EmailTemplatePath = EmailTemplatePath & "Lang1/"
            End If

            EmailTemplatePath = EmailTemplatePath & "visTemplate.html"

            If IO.File.Exists(EmailTemplatePath) Then

                FS = New IO.StreamReader(EmailTemplatePath)

                Do
                    Line = FS.ReadLine
                    Content = Content & Line

                Loop Until Line Is Nothing

                FS.Close()

            End If

        Catch

        Finally
            If FS IsNot Nothing Then
                FS = Nothing
            End If

            BuildEmailBody = Content
        End Try
    End Function

    ''' <summary>
    ''' Replaces every occurrence of each key, case-sensitively. Hashtable order is not defined, so
    ''' a value that itself contains another key may or may not be replaced in turn. A null or blank
    ''' body is returned unchanged; a Nothing KeyValuePairs throws.
    ''' </summary>
    Public Shared Function EmailInsertDynamicInfo(ByVal EmailBody As String, ByVal KeyValuePairs As Hashtable) As String

        If String.IsNullOrWhiteSpace(EmailBody) Then
            Return EmailBody
        End If

        ' Replace each key found in the body with its value
        Dim objEnum As IDictionaryEnumerator = KeyValuePairs.GetEnumerator()
        Do While objEnum.MoveNext()
            Dim Key As String = CStr(objEnum.Key)
            Dim Value As String = CStr(objEnum.Value)
            EmailBody = EmailBody.Replace(Key, Value)
        Loop

        Return EmailBody
    End Function

    <Obsolete("Use IFormattingService")> _
    Public Shared Function GetDate(ByVal DateTime As Date, ByVal CurrentLang As String, Optional ByVal ApplyBizDate As Boolean = False) As String

        Return GetDate(DateTime, CurrentLang, ApplyBizDate, False)

    End Function

    <Obsolete("Use IFormattingService")> _
    Public Shared Function GetHistoricalDate(ByVal DateTime As Date, ByVal CurrentLang As String) As String

        Return GetDate(DateTime, CurrentLang, False, True)

    End Function

    <Obsolete("Use IFormattingService")> _
    Private Shared Function GetDate(ByVal DateTime As Date, ByVal CurrentLang As String, ByVal ApplyBizDate As Boolean, ByVal HistoricalDate As Boolean) As String

        If HistoricalDate Then

            Return GetDate(DateTime, CurrentLang, ApplyBizDate, DateDisplayFormat.HISTORICAL)

        Else

            Return GetDate(DateTime, CurrentLang, ApplyBizDate, DateDisplayFormat.STANDARD)

        End If

    End Function

    ''' <summary>
    ''' Fills [DAYNAME], [DAYNUMBER], [MONTHNAME], [MONTHNUMBER] and [YEAR] in the configured
    ''' pattern; any failure returns "". E.g. "[DAYNUMBER]/[MONTHNUMBER]/[YEAR]" gives "5/03/yyyy"
    ''' for the fifth of March.
    ''' </summary>
    <Obsolete("Use IFormattingService")> _
    Private Shared Function GetDate(ByVal DateTime As Date, ByVal CurrentLang As String, ByVal ApplyBizDate As Boolean, ByVal DateFormat As DateDisplayFormat) As String

        Dim FormattedDate As String
        Dim FinalDate As Date
        Dim DayNumber As String
        Dim MonthNumber As String
        Dim Year As String
        Dim DayName As String
        Dim MonthName As String
        Dim strDateDisplayFormat As String

        Try

            ' With ApplyBizDate, times before the business day start count as the previous day.
            If ApplyBizDate Then

                FinalDate = GetBusinessDate(DateTime)

            Else

                FinalDate = DateTime

            End If

            ' %d gives the day without a leading zero (5), and MM gives the month with one (03).
            DayNumber = Format(FinalDate, "%d")
            MonthNumber = Format(FinalDate, "MM")
            Year = Format(FinalDate, "yyyy")

            DayName = GetDayName(FinalDate, CurrentLang)
            MonthName = GetMonthName(FinalDate, CurrentLang)

            ' Get dateDisplayFormat from config file
            Select Case DateFormat
                Case DateDisplayFormat.HISTORICAL
                    strDateDisplayFormat = Nz(ConfigurationManager.AppSettings("HistoricalDateDisplayFormat"), "[DAYNUMBER] [MONTHNAME] [YEAR]")
                Case DateDisplayFormat.LOYALTY
                    strDateDisplayFormat = Nz(ConfigurationManager.AppSettings("LoyaltyDateDisplayFormat"), "[DAYNUMBER] [MONTHNAME] [YEAR]")
                Case DateDisplayFormat.STANDARD
                    strDateDisplayFormat = Nz(ConfigurationManager.AppSettings("DateDisplayFormat"), "[DAYNAME] [DAYNUMBER] [MONTHNAME]")
                Case Else
                    strDateDisplayFormat = Nz(ConfigurationManager.AppSettings("DateDisplayFormat"), "[DAYNAME] [DAYNUMBER] [MONTHNAME]")
            End Select

            FormattedDate = Replace(strDateDisplayFormat, "[DAYNAME]", DayName)
            FormattedDate = Replace(FormattedDate, "[DAYNUMBER]", DayNumber)
            FormattedDate = Replace(FormattedDate, "[MONTHNAME]", MonthName)
            FormattedDate = Replace(FormattedDate, "[MONTHNUMBER]", MonthNumber)
            FormattedDate = Replace(FormattedDate, "[YEAR]", Year)

            GetDate = FormattedDate

        Catch ex As Exception
            GetDate = ""

        End Try

        Return GetDate

    End Function

    ''' <summary>
    ''' BizStartTimeOfDay is an hour of the day. With 6, a 02:30 session belongs to the previous
    ''' business day and keeps its time of day, while 06:00 stays on its own date. Only the hour is
    ''' compared, so 05:59 still counts as the previous day. A missing, 0 or non-numeric setting
    ''' returns the date unchanged.
    ''' </summary>
    Friend Shared Function GetBusinessDate(ByVal SessionDateTime As DateTime) As Date

        Dim lngStartTime As Integer
        Dim lngSessionTime As Integer

        Try
            lngStartTime = CInt(ConfigurationManager.AppSettings("BizStartTimeOfDay"))
        Catch ex As Exception
            lngStartTime = 0
        End Try

        lngSessionTime = CInt(Format(SessionDateTime, "HH"))

        ' If start time is midnight or if the sesssion time
        ' is after start minus 1, return the current date
        If lngSessionTime < lngStartTime And lngStartTime <> 0 Then

            ' Otherwise return a day earlier (anything before the start time is treated
            ' as being the previous day).
            Return DateAdd(DateInterval.Day, -1, SessionDateTime)

        Else

            Return SessionDateTime

        End If

    End Function

    ''' <summary>
    ''' Picks one of two name patterns from appSettings by the first character of the last name, or
    ''' of the first name when there is no last name. It then fills [SALUTATION], [FIRSTNAME],
    ''' [MIDDLEINITIAL] and [LASTNAME]. Any failure returns "first last".
    ''' </summary>
    Public Shared Function FormatPersonsName(ByVal FirstName As String, ByVal MiddleInitial As String, ByVal LastName As String, Optional ByVal Salutation As String = "") As String

        ' This assembles multiple parts of a name into a formatted name and returns to caller
        Dim FullName As String
        Dim FormattedName As String
        Dim RangeStart As Integer
        Dim RangeEnd As Integer
        Dim NameValue As Integer
        Dim FormatRanges As String
        Dim FormatRange As String

        Dim FormatMatched As Boolean
        Try

            FullName = Nz(FirstName, "") & " " & Nz(LastName, "")

            ' There are two cases - one for concatenating the name
            ' if it contains only normal names and one for if it
            ' contains unicode characters.

            ' Read the format for people whose names contain unicode characters
            Dim NameFormatIfUnicode As String = Nz(ConfigurationManager.AppSettings("PersonsNameFormatForSpecifiedUnicodeRange"), "[FIRSTNAME] [LASTNAME]")
            Dim NameFormatIfNotUnicode As String = Nz(ConfigurationManager.AppSettings("PersonsNameFormatForRestOfUnicodeRange"), "[FIRSTNAME] [LASTNAME]")
            ' The setting holds comma-separated inclusive hex ranges, each joined by "-" or an en
            ' dash, with an optional 0x, e.g. "0x4E00-0x9FFF". A range that does not parse is
            ' skipped. If none matches, or the setting is empty, the rest-of-range pattern
            ' applies.
            FormatRanges = Nz(ConfigurationManager.AppSettings("PersonsNameFormatUnicodeRange"), "")

            ' Strip out the different unicode ranges from the settings
            For Each FormatRange In FormatRanges.Split(",")

                ' Last name is the important one if it exists, else use first name to end on
                If LastName IsNot Nothing AndAlso LastName.Length > 0 Then
                    NameValue = GetUnicodeValue(LastName.Substring(0, 1))
                ElseIf FirstName IsNot Nothing AndAlso FirstName.Length > 0 Then
                    NameValue = GetUnicodeValue(FirstName.Substring(0, 1))
                Else
                    ' With neither a last nor a first name, the rest-of-range pattern is used
                    ' without checking ranges.
                    FormattedName = NameFormatIfNotUnicode
                    FormatMatched = True
                    Exit For
                End If

                ' Find the index of the seperator
                Dim Index As Integer = FormatRange.IndexOf("-")

                If Index = -1 Then
                    Index = FormatRange.IndexOf("–")
                End If

                ' Now split out the range limits for unicode character format checking
                Try
                    RangeStart = Integer.Parse(FormatRange.Substring(0, Index).Replace("0x", ""), System.Globalization.NumberStyles.HexNumber)
                    RangeEnd = Integer.Parse(FormatRange.Substring(Index + 1).Replace("0x", ""), System.Globalization.NumberStyles.HexNumber)
                Catch
                    ' The range couldn't be parsed
                    Continue For
                End Try

                ' Check to see if this name should use the unicode format
                If NameValue >= RangeStart And NameValue <= RangeEnd Then
                    FormattedName = NameFormatIfUnicode
                    FormatMatched = True
                    Exit For
                End If
            Next

            ' Set the default when no unicode names are found.
            If Not FormatMatched Then
                FormattedName = NameFormatIfNotUnicode
            End If

            FormattedName = Replace(FormattedName, "[SALUTATION]", Salutation)
            FormattedName = Replace(FormattedName, "[FIRSTNAME]", FirstName)
            FormattedName = Replace(FormattedName, "[MIDDLEINITIAL]", MiddleInitial)
            FormattedName = Replace(FormattedName, "[LASTNAME]", LastName)

            FormatPersonsName = FormattedName

        Catch ex As Exception
            FormatPersonsName = FullName

        End Try
    End Function

    ''' <summary>
    ''' Returns the UTF-16 code unit of the character. GetBytes gives two little-endian bytes, e.g.
    ''' "A" gives 0x41, 0x00 and so 65. A character outside the Basic Multilingual Plane yields its
    ''' high surrogate (0xD800 to 0xDBFF), so ranges for such scripts must be written in those
    ''' terms.
    ''' </summary>
    Private Shared Function GetUnicodeValue(ByVal UnicodeChar As Char) As Integer

        ' A Unicode character can be upto 4 bytes long (although rarely) so up to a 32bit
        ' integer can be used to store it
        Dim i As Integer
        Dim UnicodeValue As Integer = 0
        For Each b As Byte In System.Text.UnicodeEncoding.Unicode.GetBytes(UnicodeChar)
            UnicodeValue = (CInt(b) << (i * 8)) Or UnicodeValue
            i = i + 1
        Next
        Return UnicodeValue

    End Function

    Public Shared Function GetCinemaName(ByVal ConfigUtilAppId As String, _
                                  ByVal CurrentLang As String, _
                                  ByVal SessionId As String, _
                                  ByVal CinemaId As String) As String

        Return GetCinemaName(ConfigUtilAppId, _
                        CurrentLang, _
                        SessionId, _
                        CinemaId, False)

    End Function

    ''' <summary>
    ''' Returns the cinema's display name for the session, from the Alt column for language "2".
    ''' Returns "" when the lookup fails or returns no row. Unless IgnoreCinOperator is set,
    ''' includeCinOperatorSite = Y passes True as the operator flag.
    ''' </summary>
    Public Shared Function GetCinemaName(ByVal ConfigUtilAppId As String, _
                                  ByVal CurrentLang As String, _
                                  ByVal SessionId As String, _
                                  ByVal CinemaId As String, _
                                  ByVal IgnoreCinOperator As Boolean) As String

        Dim objData As DataServices
        Dim CinOperatorFlag As Boolean = False
        Dim objDsCinema As DataSet
        Dim CinemaName As String = ""
        Dim CinemaOutcome As String


        objData = GetDataServices()

        ' db call to get cinema list here
        Try
            If IgnoreCinOperator Then
                CinOperatorFlag = False
            ElseIf Nz(ConfigurationManager.AppSettings("includeCinOperatorSite"), "N") = "Y" Then
                CinOperatorFlag = True
            End If

            ' SessionId must be numeric; otherwise CInt throws and the result is "".
            objDsCinema = objData.GetCinemaNameBySession(CInt(SessionId), CinemaId, CinOperatorFlag, CinemaOutcome)

            Try

                If CurrentLang = "2" Then
                    CinemaName = Nz(objDsCinema.Tables(0).Rows(0).Item("Cinema_strDisplayNameAlt"), "")
                Else
                    CinemaName = Nz(objDsCinema.Tables(0).Rows(0).Item("Cinema_strDisplayName"), "")
                End If

            Catch ex As Exception

                CinemaName = ""

            End Try

            ' check if get cinema list has failed completely.
        Catch ex As Exception

            Return ""

        Finally

            ' clear object
            If objData IsNot Nothing Then
                objData.Dispose()
                objData = Nothing
            End If

            GetCinemaName = CinemaName

        End Try

    End Function

    ''' <summary>
    ''' Instantiates a dataservices object and then calls the 
    ''' GetCinemaOpName db function from there . Assembles the return parameters
    ''' </summary>
    ''' <param name="CinemaID"></param>
    ''' <param name="SessionID"></param>
    ''' <param name="CurrentLang"> current language code </param>
    ''' <param name="CinemaOpName">cinema operator name. returned</param>
    ''' <returns>boolean - cinema operator record found</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCinemaOpName(ByVal CinemaID As String, ByVal SessionID As String, _
    ByVal CurrentLang As String, ByRef CinemaOpName As String) As Boolean

        Dim objDbData As DataServices
        Dim objCinemaOpDS As DataSet
        Dim strDbResult As String

        objDbData = GetDataServices()
        CinemaOpName = ""

        Try
            ' call db cinema operator resolution function
            objCinemaOpDS = objDbData.GetCinemaOpName(CinemaID, SessionID, strDbResult)

            ' check if no data returned 
            If objCinemaOpDS Is Nothing Or Not (strDbResult = "OK") Then
                Return False
            End If

            ' If multi-language is on  and two-language setup has an 
            ' alternative language record in the cinema operator table:
            ' alt language record(if making the transaction in language 2)
            ' language 1 record ( if making the transaction in language 1)

            Try
                If CurrentLang = "2" Then
                    CinemaOpName = objCinemaOpDS.Tables(0).Rows(0).Item("CinOperator_strNameAlt")

                Else
                    CinemaOpName = objCinemaOpDS.Tables(0).Rows(0).Item("CinOperator_strName")

                End If

            Catch
                CinemaOpName = ""
            End Try

            ' Returns True once the lookup succeeded, even if the name column was null or missing
            ' and CinemaOpName stayed "".
            Return True

        Catch ex As Exception

            Vista.Connect.WebClient.DataServices.ClientErrorMgr(-1, ex.Message.ToString, _
                       "visUtilities - GetCinemaOpName", GetDBAppId())
            Return False

        Finally

            If objDbData IsNot Nothing Then
                objDbData.Dispose()
                objDbData = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' visLang is added only when DualLanguageMode is exactly "Y". The other page URL helpers below
    ''' follow the same rule.
    ''' </summary>
    Public Shared Function GetChangeTicketsUrl(CurrentLang As String) As String

        If GetDualLanguageMode() = "Y" Then
            Return "visSelectTickets.aspx?visLang=" & CurrentLang
        Else
            Return "visSelectTickets.aspx"
        End If

    End Function

    ''' <summary>
    ''' Returns the text after the last "/": "/app/visPayment.aspx" gives "visPayment.aspx". With no
    ''' "/" it returns the whole string.
    ''' </summary>
    Public Shared Function GetPageName(ByVal Script As String) As String

        Dim PageName As String
        Dim LenScript As Integer = 0
        Dim GetLen As Integer = 0

        LenScript = Len(Script)
        GetLen = InStrRev(Script, "/")
        GetLen = LenScript - GetLen
        PageName = Right(Script, GetLen)

        GetPageName = PageName


    End Function

    ''' <summary>
    ''' Returns the path relative to the application base, trying FileName as given, then with .gif,
    ''' then with .jpg, e.g. "Images/Lang2/logo.gif". Language "2" looks only in the Lang2
    ''' subfolder, with no fallback to the folder itself. Returns "" when nothing exists.
    ''' </summary>
    Public Shared Function CheckVariableImagePath(ByVal FolderName As String, ByVal FileName As String, ByVal CurrentLang As String) As String

        ' This checks if a file with the path given in FolderName + /Lang<CurrentLang> exists.
        ' If it does exist, this path/file is returned, otherwise a null string is returned.

        Dim TestPath As String
        Dim FilePath As String

        ' Check if file exists in required folder (add "\" to folder path if need be to check
        ' if valid path first)

        ' First element of path is always folder in web site parent folder, e.g. "Images"
        TestPath = System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase

        ' Check if we have to add a "/" to the folder
        FilePath = FolderName
        If Right(FilePath, 1) <> "/" Then
            FilePath = FilePath & "/"
        End If

        If CurrentLang = "2" Then
            FilePath = FilePath & "Lang2/"
        End If
        FilePath = FilePath & FileName

        If System.IO.File.Exists(TestPath & FilePath) Then
            Return FilePath
        End If

        If System.IO.File.Exists(TestPath & FilePath & ".gif") Then
            Return FilePath & ".gif"
        End If

        If System.IO.File.Exists(TestPath & FilePath & ".jpg") Then
            Return FilePath & ".jpg"
        End If

        ' File does not exist, return null string
        Return ""

    End Function

    Public Shared Function GetSelectSeatsURL(ByVal CurrentLang As String) As String

        Dim SelectSeatsURL As String = ""

        If GetDualLanguageMode() = "Y" Then
            SelectSeatsURL = "visSelectSeats.aspx?visLang=" & CurrentLang
        Else
            SelectSeatsURL = "visSelectSeats.aspx"
        End If

        Return SelectSeatsURL

    End Function

    Public Shared Function GetSelectConcessionsURL(ByVal CurrentLang As String) As String

        If GetDualLanguageMode() = "Y" Then
            Return "visSelectConcessions.aspx?visLang=" & CurrentLang
        Else
            Return "visSelectConcessions.aspx"
        End If

    End Function

    Public Shared Function GetPayWithPointsURL(ByVal CurrentLang As String) As String

        Dim PayWithPointsURL As String = ""

        If visUtilities.GetDualLanguageMode() = "Y" Then
            PayWithPointsURL = "visPayWithPoints.aspx?visLang=" & CurrentLang
        Else
            PayWithPointsURL = "visPayWithPoints.aspx"
        End If

        Return PayWithPointsURL

    End Function

    ''' <summary>
    ''' E.g. dual-language mode, language 2 and CART_ORDER_EXPIRED give
    ''' "OrderCart.aspx?visLang=2&amp;cartMessage=10". CART_OK adds no cartMessage.
    ''' </summary>
    Public Shared Function GetOrderSummaryURL(ByVal CurrentLang As String, ByVal ReviewMessage As CartMessage) As String

        Dim OrderSummaryURL As String = ""

        If visUtilities.GetDualLanguageMode() = "Y" Then
            OrderSummaryURL = "OrderCart.aspx?visLang=" & CurrentLang
        Else
            OrderSummaryURL = "OrderCart.aspx"
        End If

        If ReviewMessage <> CartMessage.CART_OK Then
            If OrderSummaryURL.IndexOf("?") > 0 Then
                OrderSummaryURL = OrderSummaryURL & "&cartMessage=" & CInt(ReviewMessage)
            Else
                OrderSummaryURL = OrderSummaryURL & "?cartMessage=" & CInt(ReviewMessage)
            End If
        End If

        Return OrderSummaryURL

    End Function

    Public Shared Function GetPaymentPageURL(ByVal HttpReferer As String, ByVal IsDualLang As Boolean, ByVal CurrentLang As String, ByRef RemoveFrames As Boolean) As String

        ' This returns the url which called into the booking engine so that the payment page can be called back to it.
        Dim ReturnedURL As String
        Dim HttpReferrer As String = ""
        Dim SlashPos As Integer = 0
        Dim LeftHttpReferrer As String = ""
        Dim TestWithoutSSL As String = ""

        ' set indicator which will return remove frame processing flag on the payment page
        If UCase(Nz(ConfigurationManager.AppSettings("RemoveFramesOnPaymentPage"), "N")) = "Y" Then
            ' ByRef output, True only for RemoveFramesOnPaymentPage = Y in any case.
            RemoveFrames = True
        Else
            RemoveFrames = False
        End If


        TestWithoutSSL = ConfigurationManager.AppSettings("TestWithoutSSL")
        If TestWithoutSSL = "" Or TestWithoutSSL Is Nothing Then
            TestWithoutSSL = "N"
        End If

        HttpReferrer = HttpReferer

        ' Strip off numbers preceding <placeholder>.ASPX

        SlashPos = InStrRev(HttpReferrer, "/")
        ' Strip out screen file name - include http://<companyURL>
        LeftHttpReferrer = Left(HttpReferrer, SlashPos)

        ' Replace "http" with "https" to add secure return URL
        If TestWithoutSSL = "Y" Then
            ReturnedURL = Replace(LeftHttpReferrer, "http://", "http://")
        Else
            ReturnedURL = Replace(LeftHttpReferrer, "http://", "https://")
        End If

        ' Concatenate screen file name 
        If IsDualLang Then
            ReturnedURL = ReturnedURL & "visPayment.aspx?visLang=" & CurrentLang
        Else
            ReturnedURL = ReturnedURL & "visPayment.aspx"
        End If

        Return ReturnedURL

    End Function

    ''' <summary>
    ''' E.g. dual-language mode, language 1 and cinema "12" give
    ''' "visTimeOut.aspx?visLang=1&amp;visCinemaId=12".
    ''' </summary>
    Public Shared Function GetTimeoutURL(ByVal CurrentLang As String, ByVal CinemaID As String) As String

        Dim TimeoutURL As String

        If visUtilities.GetDualLanguageMode = "Y" Then
            TimeoutURL = "visTimeOut.aspx?visLang=" & CurrentLang
        Else
            TimeoutURL = "visTimeOut.aspx"
        End If
        If CinemaID <> "" Then
            If TimeoutURL.IndexOf("?") > 0 Then
                TimeoutURL = TimeoutURL & "&visCinemaId=" & CinemaID
            Else
                TimeoutURL = TimeoutURL & "?visCinemaId=" & CinemaID

            End If
        End If

        Return TimeoutURL

    End Function

    ''' <summary>
    ''' E.g. country code "99" with 1 digit to strip turns "0211234567" into "99211234567". The
    ''' number is returned unchanged when it already starts with the code, when the code is empty,
    ''' or on any failure (no cinema row, more digits to strip than the number has).
    ''' </summary>
    Public Shared Function FormatPhoneForSMS(ByVal PhoneNumber As String, ByVal CinemaID As String) As String

        ' This prepend a customer phone number with the cinema SMS country code stores in
        ' the cinema table and cutting off a number of digits from the start defined in 
        ' the cinema table.

        Dim objData As DataServices

        objData = GetDataServices()

        Dim objDsCinema As DataSet
        Dim SmsCountryCode As String = ""
        Dim NrDigitsToStrip As Integer = 0
        Dim CinemaOutcome As String

        Dim objDrCinema As DataRow
        Try
            objDsCinema = objData.GetCinemaPhoneDetails(CinemaID, CinemaOutcome)
            objDrCinema = objDsCinema.Tables(0).Rows(0)

            ' Get SMS country code
            If objDrCinema IsNot Nothing Then
                If objDrCinema.IsNull("Cinema_strPhoneCountryCode") = False Then
                    Try
                        SmsCountryCode = Nz(objDrCinema.Item("Cinema_strPhoneCountryCode"), "")
                    Catch
                        SmsCountryCode = ""
                    End Try
                End If

                ' Get no of digits to strip
                If objDrCinema.IsNull("Cinema_intRemovePhoneLeadingDigits") = False Then
                    Try
                        NrDigitsToStrip = objDrCinema.Item("Cinema_intRemovePhoneLeadingDigits")
                    Catch
                        NrDigitsToStrip = 0
                    End Try
                Else
                    NrDigitsToStrip = 0
                End If

            End If

            If SmsCountryCode <> "" Then
                ' The code must sit at the very start; a number that contains it later still gets
                ' the prefix.
                If PhoneNumber.IndexOf(SmsCountryCode) <> 0 Then

                    ' Phone number doesn't start with SMS country code - append
                    ' code and strip off leading unwanted digits and return
                    PhoneNumber = _
                        SmsCountryCode + _
                        PhoneNumber.Substring(NrDigitsToStrip)
                End If
            End If

            ' return reformatted phone number
            Return PhoneNumber

        Catch ex As Exception

            ' return original phone number
            Return PhoneNumber

        Finally

            If objData IsNot Nothing Then
                objData.Dispose()
                objData = Nothing
            End If

        End Try


    End Function

    ''' <summary>
    ''' Reads Templates/SMS/SMSTicket or SMSTicketMulti, then Lang1 or Lang2, then visTemplate.txt.
    ''' Lines are joined with no separator; returns Nothing when the file is absent.
    ''' </summary>
    Public Shared Function BuildSMSBody(ByVal Language As String, ByVal MultiSession As Boolean) As String

        Dim Line As String
        Dim FS As IO.StreamReader
        Dim Content As String
        Dim EmailTemplatePath As String

        Try

            ' Set template path to that for SMS tickets
            EmailTemplatePath = System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "Templates/SMS/"

            If MultiSession Then
                EmailTemplatePath = EmailTemplatePath & "SMSTicketMulti/"
            Else
                EmailTemplatePath = EmailTemplatePath & "SMSTicket/"
            End If

            ' Language is converted to a number for this test; a non-numeric value throws and the
            ' result is Nothing.
            If Language = 2 Then
                EmailTemplatePath = EmailTemplatePath & "Lang2/"
            Else
                EmailTemplatePath = EmailTemplatePath & "Lang1/"
            End If

            EmailTemplatePath = EmailTemplatePath & "visTemplate.txt"

            If IO.File.Exists(EmailTemplatePath) Then

                ' A file without a byte order mark is decoded as UTF-16 little-endian; one with a
                ' mark is read in the marked encoding.
                FS = New IO.StreamReader(EmailTemplatePath, System.Text.Encoding.Unicode)

                Do
                    Line = FS.ReadLine
                    Content = Content & Line

                Loop Until Line Is Nothing

                FS.Close()

            End If

        Catch ex As Exception
            'Do nothing

        Finally
            If FS IsNot Nothing Then
                FS = Nothing
            End If

            BuildSMSBody = Content
        End Try
    End Function

    <Obsolete("Please use IUserSessionService for user session management")>
    Friend Shared Function GetUserSessionID(ByRef Context As HttpContext) As String
        Dim sesCookie As HttpCookie
        Dim userID As String = String.Empty
        sesCookie = HttpContext.Current.Request.Cookies("visSessionID")
        If (Not sesCookie Is Nothing) Then userID = sesCookie.Value
        Return (userID)
    End Function

    <Obsolete("Please use IUserSessionService for user session management")>
    Friend Shared Sub SetUserSessionID(ByVal UserID As String, ByRef Context As HttpContext)
        Try
            ' Stored in session state, not in the visSessionID cookie. Errors such as unavailable
            ' session state are ignored.
            Context.Session("visSessionID") = UserID
        Catch
        End Try
    End Sub

    <Obsolete("Please use IFormsAuthentication for loyalty session management")>
    Friend Shared Function GetUserLoyaltyID(ByRef Context As HttpContext) As String
        Dim LoyaltyID As String = ""
        If Context.Session("visLoyaltyID") <> "" Then
            LoyaltyID = Context.Session("visLoyaltyID")
        Else
            ' When the session holds no ID, a new 32-character GUID string is returned but not
            ' stored. Each call then gives a different ID until SetUserLoyaltyID saves one.
            LoyaltyID = Replace(System.Guid.NewGuid.ToString, "-", "")
        End If
        Return (LoyaltyID)
    End Function

    <Obsolete("Please use IFormsAuthentication for loyalty session management")>
    Friend Shared Sub SetUserLoyaltyID(ByVal LoyaltyID As String, ByRef Context As HttpContext)
        Try
            Context.Session("visLoyaltyID") = LoyaltyID
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' True only when the request carries a visSessionID cookie.
    ''' </summary>
    <Obsolete("Please use IUserSessionService for user session management")>
    Friend Shared Function CheckCookieEnabled(ByVal Context As HttpContext) As Boolean
        Dim sesCookie As HttpCookie
        Try
            If (Not Context.Request.Cookies("visSessionID") Is Nothing) Then
                sesCookie = Context.Request.Cookies("visSessionID")
            End If
            If (sesCookie Is Nothing) Then
                ' The cookie expired or the user's browser doesn't accept cookies - in either case the user is confused
                Return (False)
            Else
                Return (True)
            End If
        Catch
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Returns NONE if the loyalty purchase process signin mode is undefined.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetLoyaltyPurchaseSignInMethod() As String
        Dim LtyPurchaseProcessSignInMode As String
        LtyPurchaseProcessSignInMode = UCase(Nz(ConfigurationManager.AppSettings("LoyaltyPurchaseProcessSignInMode"), ""))
        ' Upper-cased, so callers compare in capitals; unset gives "NONE".
        If LtyPurchaseProcessSignInMode = "" Then LtyPurchaseProcessSignInMode = "NONE"
        Return LtyPurchaseProcessSignInMode
    End Function

    ''' <summary>
    ''' 'Render some properties "safe" for inclusion in javascript function calls
    ''' </summary>
    ''' <param name="strJScriptParam">The input string.</param>
    ''' <returns>Return a safe string with ' replaced by \' to avoid javascript
    '''          compilation error.</returns>
    ''' <remarks></remarks>
    Friend Shared Function JScriptSafeString(ByVal strJScriptParam As String) As String
        ' Only ' becomes \', for use inside single-quoted script literals. Nothing gives "".
        Return Replace(Nz(strJScriptParam, ""), "'", "\'")
    End Function

    ''' <summary>
    ''' Appends to the list without clearing it: first a "-" item with value "", then the makes for
    ''' "MOBILEMAKE" (any case), or else the models of SelectedMake. On any failure only the "-"
    ''' item is added.
    ''' </summary>
    Friend Shared Sub LoadMobileList(ByVal DropDownType As String, ByVal SelectedMake As String, ByRef dropMobile As System.Web.UI.WebControls.DropDownList)

        Dim objData As DataServices
        Dim objDS As DataSet
        Dim strMessage As String
        Dim objDR As DataRow
        Dim objListItem As System.Web.UI.WebControls.ListItem

        ' The control on the screen is a list box, so add a blank item at the start of the list
        objData = GetDataServices()

        objListItem = New System.Web.UI.WebControls.ListItem("-", "")
        dropMobile.Items.Add(objListItem)

        Try

            If UCase(DropDownType) = "MOBILEMAKE" Then

                objDS = objData.GetMobileList(strMessage)

                For Each objDR In objDS.Tables(0).Rows
                    dropMobile.Items.Add(objDR.Item("Mobile_strMake"))
                Next

            Else

                objDS = objData.GetMobileList(SelectedMake, strMessage)

                For Each objDR In objDS.Tables(0).Rows
                    dropMobile.Items.Add(objDR.Item("Mobile_strModel"))
                Next

            End If

        Catch
            ' Don't report an error if anything fails - just add the 
            ' one item on the list.

        Finally

            If objData IsNot Nothing Then
                objData.Dispose()
                objData = Nothing
            End If

        End Try

    End Sub

    Friend Shared Sub GetTwoPhaseCardDetails(ByVal CardType As String, ByRef CardNumber As String, ByRef CardCVC As String)

    End Sub

    Public Shared Function InvokeNum(ByVal String1 As String, ByVal String2 As String) As String

        Dim objData As DataServices

        objData = GetDataServices()
        InvokeNum = DataServices.InvokeNum(String1, String2)
        objData.Dispose()

    End Function

    ''' <summary>
    ''' TicketInfo is a "|" list with four fields per ticket type: two name parts, total price, and
    ''' comma-separated seats. "Adult|Std|24.00|A1,A2|Child|Std|10.00|unallocated" gives the rows
    ''' (label, "Adult Std", "A1 A2", "24.00") and ("", "Child Std", "", "10.00"). Returns Nothing
    ''' for "".
    ''' </summary>
    Public Shared Function BuildOrderDetailsTicketDatatable(ByVal TicketLabel As String, ByVal BookingFee As Integer, ByVal TicketInfo As String) As DataTable

        Dim TicketParams() As String
        Dim objRowItem As DataRow
        Dim objDataTableItem As DataTable
        Dim UpperBound As Integer = 0

        Dim iCounter As Integer = 0
        Dim strSection As String = ""

        ' Return nothing if there is no ticket information
        If TicketInfo = "" Then
            Return Nothing
        End If

        ' Create table
        objDataTableItem = New DataTable
        objDataTableItem.Columns.Add("TicketLabel")
        objDataTableItem.Columns.Add("TicketType")
        objDataTableItem.Columns.Add("SeatList")
        objDataTableItem.Columns.Add("TotalPrice")

        ' Ticket info is composed of a ticket name x 2, a price and a seat list.
        TicketParams = Split(TicketInfo, "|")

        UpperBound = TicketParams.GetUpperBound(0)

        Do While iCounter <= UpperBound

            ' All the details are concatenated with "|" seperators. If there
            ' is an empty one, then no more details to come so exit
            If TicketParams(iCounter) = "" Then
                ' An empty field ends the list only when BookingFee is 0; otherwise it is read as
                ' the start of another group.
                If BookingFee = 0 Then Exit Do
            End If

            ' TD1 TicketNumber + TicketType
            Try
                ' Create new row to be inserted into table
                objRowItem = objDataTableItem.NewRow

                ' Read 2 items from reply string and concatenate - this is
                ' enough to uniquely identify any given ticket type

                If iCounter = 0 Then
                    objRowItem.Item("TicketLabel") = TicketLabel
                Else
                    objRowItem.Item("TicketLabel") = ""
                End If

                objRowItem.Item("TicketType") = _
                    TicketParams(iCounter) & " " & TicketParams(iCounter + 1)

                ' Return parameters from above block
                iCounter = iCounter + 2

                ' TD4 TotalPrice
                ' Retrieve total ticket price

                objRowItem.Item("TotalPrice") = TicketParams(iCounter)

                iCounter = iCounter + 1

                ' TD5 Seat List
                ' Retrieve any seat numbers allocated to this block.
                ' These may be null if the cinema has no seat management yet
                ' still has zoned pricing (it will probaly have allocated cinema
                ' tickers if it has no seat management).
                strSection = Replace(TicketParams(iCounter), ",", " ")
                If strSection = "unallocated" Then
                    strSection = ""
                End If
                objRowItem.Item("SeatList") = strSection

                iCounter = iCounter + 1

                ' Add row to table
                objDataTableItem.Rows.Add(objRowItem)

            Catch
                ' Error occured extracting ticket information, return what has been extracted so far
                Exit Do
            End Try
        Loop

        ' Return table to calling code
        BuildOrderDetailsTicketDatatable = objDataTableItem

    End Function

    ''' <summary>
    ''' Three fields per item: two name parts and the total price. "Popcorn|Large|6.50" gives one
    ''' row (label, "Popcorn Large", "6.50"). A trailing "|" or an incomplete group stops the loop
    ''' with the rows read so far.
    ''' </summary>
    Public Shared Function BuildOrderDetailsConcessionsDatatable(ByVal ConcessionLabel As String, ByVal ConcessionInfo As String) As DataTable

        Dim ConcessionParams() As String
        Dim objRowItem As DataRow
        Dim objDataTableItem As DataTable
        Dim UpperBound As Integer = 0
        Dim iCounter As Integer = 0

        ' Return nothing if empty as it is easier
        ' to create a different email template if there
        ' are no tickets booked
        If ConcessionInfo = "" Then Return Nothing

        ' Create table
        objDataTableItem = New DataTable
        objDataTableItem.Columns.Add("ConcessionLabel")
        objDataTableItem.Columns.Add("ItemDescription")
        objDataTableItem.Columns.Add("TotalPrice")

        ' Concession info is composed of a name x 2 and a total price
        ConcessionParams = Split(ConcessionInfo, "|")

        UpperBound = ConcessionParams.GetUpperBound(0)

        Do While iCounter <= UpperBound

            Try
                ' Create new row to be inserted into table
                objRowItem = objDataTableItem.NewRow

                ' TD1 = Concession Label
                If iCounter = 0 Then
                    objRowItem.Item("ConcessionLabel") = ConcessionLabel
                Else
                    objRowItem.Item("ConcessionLabel") = ""
                End If

                ' TD2 = Concession Description
                objRowItem.Item("ItemDescription") = _
                    ConcessionParams(iCounter) & " " & ConcessionParams(iCounter + 1)

                ' Return parameters from above block
                iCounter = iCounter + 2

                ' TD3 = Concession Price
                objRowItem.Item("TotalPrice") = ConcessionParams(iCounter)
                iCounter = iCounter + 1

                ' Add row to table
                objDataTableItem.Rows.Add(objRowItem)

            Catch
                ' Error occured extracting concession information, return what has been extracted so far
                Exit Do
            End Try
        Loop

        ' Return table to calling code
        BuildOrderDetailsConcessionsDatatable = objDataTableItem

    End Function

    ''' <summary>
    ''' Returns a script block that shows a minutes:seconds countdown and sends the browser to
    ''' TimeoutURL when it reaches zero. If the order has already run past TimeLimit seconds since
    ''' OrderUpdated, it returns "" and sets TimeOut. On failures it returns "" and sets
    ''' UnexpectedError. Callers must check both flags before using an empty result. PageName is
    ''' compared lower-cased and without its extension, e.g. "visSelectTickets".
    ''' </summary>
    Public Shared Function BuildCountDownScript(ByVal PageName As String, ByVal ResetTime As Boolean, ByVal TimeoutURL As String, ByVal TimeLimit As String, ByVal OrderUpdated As DateTime, ByRef TimeOut As Boolean, ByRef UnexpectedError As Boolean) As String

        Dim ScriptName As String
        Dim sbScript As New System.Text.StringBuilder

        ScriptName = "BuildCountDownScript - " & PageName

        ' ****************************************************************************************************
        ' This function returns some client script to create a countdown clock.
        ' It functions by comparing the date/time originally given to the order with
        ' the current date/time. If it has passed the time limit, it returns a TimeOut flag which the
        ' calling program uses to invoke the timeout screen.
        ' It is also  given a parameter to reset the timelimit again for a certain screen.
        '***************************************************************************************************

        ' Get server stuff
        Dim strServerYear As String
        Dim strServerMonth As String
        Dim strServerDay As String

        Dim strServerHour As String
        Dim strServerMinute As String
        Dim strServerSecond As String

        ' Get client stuff
        Dim strClientYear As String = ""
        Dim strClientMonth As String = ""
        Dim strClientDay As String = ""

        Dim strClientHour As String = ""
        Dim strClientMinute As String = ""
        Dim strClientSecond As String = ""

        strServerYear = ""
        strServerMonth = ""
        strServerDay = ""

        strServerHour = ""
        strServerMinute = ""
        strServerSecond = ""

        strClientYear = ""
        strClientMonth = ""
        strClientDay = ""

        strClientHour = ""
        strClientMinute = ""
        strClientSecond = ""

        Try

            strServerYear = Year(OrderUpdated)
            strServerMonth = Month(OrderUpdated)
            strServerDay = Day(OrderUpdated)

            strServerHour = Hour(OrderUpdated)
            strServerMinute = Minute(OrderUpdated)
            strServerSecond = Second(OrderUpdated)

            ' An OrderUpdated still at its default value (year 1, midnight) means the booking time
            ' could not be read.
            If CDbl(strServerYear) = 1 And CDbl(strServerMonth) = 1 And CDbl(strServerDay) = 1 And _
               CDbl(strServerHour) = 0 And CDbl(strServerMinute) = 0 And CDbl(strServerSecond) = 0 Then
                ' Cannot retrieve time for booking
                DataServices.ClientErrorMgr(-1, "Could not get booking time to initialise clock, maybe a problem querying or connecting to VISTAIT. Page: " & PageName, _
                        "visUtilities - " & ScriptName, visUtilities.GetDBAppId())

                ' On visSelectTickets a missing booking time counts as an unexpected error; on any
                ' later page it is treated as a timeout.
                If LCase(PageName) = "visselecttickets" Then
                    UnexpectedError = True
                Else
                    TimeOut = True
                End If
                Return ""
            End If

            ' If on page is visSelectTickets, initial order will always be null ( cancelled or completed). Just do INSERT on the order table and set a new time limit.
            ' and continue on.
            ' otherwise, if the elapsed time on the order updated time and time limit is - set timeout flag and stop generating other script ( ASP requires the
            ' script calling function )
            If Not LCase(PageName) = "visselecttickets" AndAlso DateAdd(DateInterval.Second, CInt(TimeLimit), OrderUpdated) < Now Then
                ' Reached when OrderUpdated plus TimeLimit seconds is already past, e.g. a 600 s
                ' limit on an order updated 601 s ago. visSelectTickets never takes this path.
                TimeOut = True
                Return ""
            End If

            ' Get client date/time
            strClientYear = Year(Now())
            strClientMonth = Month(Now())
            strClientDay = Day(Now())

            strClientHour = Hour(Now())
            strClientMinute = Minute(Now())
            strClientSecond = Second(Now())

            ' Write calculated data to returned string
            If Not strClientYear = "" And
               Not strClientMonth = "" And
               Not strClientDay = "" And
               Not strClientHour = "" And
               Not strClientMinute = "" And
               Not strClientSecond = "" And
               Not strServerYear = "" And
               Not strServerMonth = "" And
               Not strServerDay = "" And
               Not strServerHour = "" And
               Not strServerMinute = "" And
               Not strServerSecond = "" Then

                ' Add processing flag and initialisation of images
                ' NB - the images have been added to the cache and are shared between sessions
                sbScript.AppendLine("<script language='javascript'>")
                ' Other script on the page can set stopClock to true to freeze the display; this
                ' loop then schedules no further ticks.
                sbScript.AppendLine("var stopClock = false;")
                sbScript.AppendLine("c1 = new Image(); c1.src = 'Applet/images/c1.gif';")
                sbScript.AppendLine("c2 = new Image(); c2.src = 'Applet/images/c2.gif';")
                sbScript.AppendLine("c3 = new Image(); c3.src = 'Applet/images/c3.gif';")
                sbScript.AppendLine("c4 = new Image(); c4.src = 'Applet/images/c4.gif';")
                sbScript.AppendLine("c5 = new Image(); c5.src = 'Applet/images/c5.gif';")
                sbScript.AppendLine("c6 = new Image(); c6.src = 'Applet/images/c6.gif';")
                sbScript.AppendLine("c7 = new Image(); c7.src = 'Applet/images/c7.gif';")
                sbScript.AppendLine("c8 = new Image(); c8.src = 'Applet/images/c8.gif';")
                sbScript.AppendLine("c9 = new Image(); c9.src = 'Applet/images/c9.gif';")
                sbScript.AppendLine("c0 = new Image(); c0.src = 'Applet/images/c0.gif';")
                sbScript.AppendLine("cb = new Image(); cb.src = 'Applet/images/cb.gif';")
                sbScript.AppendLine("var up,down;var min1,sec1;var cmin2,csec2;")

                ' VB months run 1 to 12 and JavaScript Date months run 0 to 11. Both dates are
                ' built the same way, and only their difference is used.
                sbScript.AppendLine("var bookingDateTime = new Date(" & strServerYear & "," & strServerMonth & "," & strServerDay & "," & strServerHour & "," & strServerMinute & "," & strServerSecond & ");")
                ' TimeLimit is emitted as script text and also passed to CInt above, so it must be
                ' a whole number of seconds.
                sbScript.AppendLine("var timeLimit = " & TimeLimit & " ;")
                sbScript.AppendLine("var pauseTime;")

                ' Despite the names, this and bookingDateTime both come from the server clock at
                ' render time. The countdown therefore does not depend on the browser clock being
                ' set right; only the time that passes after the page loads counts.
                sbScript.AppendLine("var currTime = new Date(" & strClientYear & "," & strClientMonth & "," & strClientDay & "," & strClientHour & "," & strClientMinute & "," & strClientSecond & ");")
                ' On the two payment pages, ResetTime restarts the full TimeLimit from page load
                ' instead of counting from OrderUpdated.
                If (LCase(PageName) = "vispayment" Or LCase(PageName) = "viswebpaymentconfirm") And ResetTime Then
                    sbScript.AppendLine("var timeLeft = " & TimeLimit & " * 1000;")
                Else
                    ' E.g. TimeLimit 600 with the order last updated 240 s before render gives
                    ' timeLeft = 360000 ms. DownRepeat decrements before it draws, so the first
                    ' value shown is 05:59.
                    sbScript.AppendLine("var timeLeft = bookingDateTime.getTime() + (timeLimit * 1000) - currTime.getTime();")
                End If
                sbScript.AppendLine("CountDown();")

                sbScript.AppendLine("function CountDown() {")
                sbScript.AppendLine("  var totSec, sec, totMin, minute;")
                sbScript.AppendLine("  if (timeLeft > 0) {")
                sbScript.AppendLine("      totSec = (Math.ceil(timeLeft/1000));")
                sbScript.AppendLine("      sec =    (totSec % 60);")
                sbScript.AppendLine("      totMin = (totSec - sec) / 60;")
                ' Only minutes and seconds are drawn, so whole hours drop out of the display: a
                ' timeLeft of 3700 s shows as 01:40.
                sbScript.AppendLine("      minute = (totMin % 60);")
                sbScript.AppendLine("      cmin2=minute;")
                sbScript.AppendLine("      csec2=0+sec;")
                sbScript.AppendLine("      DownRepeat();")
                sbScript.AppendLine("  } else {")
                ' TimeoutURL is written unchanged inside single quotes, so it must not contain a
                ' single quote.
                sbScript.AppendLine("      location = '" & TimeoutURL & "';")
                sbScript.AppendLine("  }")
                sbScript.AppendLine("}")

                sbScript.AppendLine("function StartAgain() {")
                sbScript.AppendLine("  var now = new Date();")
                ' 15000 ms is the final stretch that started at 00:15. With under one second left
                ' the browser goes straight to the timeout page.
                sbScript.AppendLine("  timeLeft = 15000 - (now.getTime() - pauseTime);")
                sbScript.AppendLine("  if (timeLeft < 1000) {")
                sbScript.AppendLine("      location = '" & TimeoutURL & "';")
                sbScript.AppendLine("      return;")
                sbScript.AppendLine("  }")
                sbScript.AppendLine("  var totSec = (Math.ceil(timeLeft/1000));")
                sbScript.AppendLine("  var sec =    (totSec % 60);")
                sbScript.AppendLine("  var totMin = (totSec - sec) / 60;")
                sbScript.AppendLine("  var minute = (totMin % 60);")
                sbScript.AppendLine("  cmin2=minute;")
                sbScript.AppendLine("  csec2=0+sec;")
                sbScript.AppendLine("  DownRepeat();")
                sbScript.AppendLine("}")

                sbScript.AppendLine("function DownRepeat() {")
                sbScript.AppendLine("  csec2--;")
                sbScript.AppendLine("  if(csec2==-1) {")
                sbScript.AppendLine("      csec2=59; cmin2--;")
                sbScript.AppendLine("  }")
                sbScript.AppendLine("  if(cmin2==-1) {")
                sbScript.AppendLine("      cmin2=59;")
                sbScript.AppendLine("  }")
                sbScript.AppendLine("  if (cmin2 <= 9) {")
                ' The page must contain images named d and e (minute tens and units) and g and h
                ' (second tens and units). The digit pictures are taken from the c0 to c9
                ' preloads.
                sbScript.AppendLine("      document.images.d.src = c0.src;")
                sbScript.AppendLine("      document.images.e.src = eval('c'+cmin2+'.src');")
                sbScript.AppendLine("  }")
                sbScript.AppendLine("  else {")
                sbScript.AppendLine("      document.images.d.src = eval('c'+Math.floor(cmin2/10)+'.src');")
                sbScript.AppendLine("      document.images.e.src = eval('c'+(cmin2%10)+'.src');")
                sbScript.AppendLine("  }")

                sbScript.AppendLine("  if (csec2 <= 9) {")
                sbScript.AppendLine("      document.g.src = c0.src;")
                sbScript.AppendLine("      document.images.h.src = eval('c'+csec2+'.src');")
                sbScript.AppendLine("  }")
                sbScript.AppendLine("  else {")
                sbScript.AppendLine("      document.images.g.src = eval('c'+Math.floor(csec2/10)+'.src');")
                sbScript.AppendLine("      document.images.h.src = eval('c'+(csec2%10)+'.src');")
                sbScript.AppendLine("  }")

                ' At 00:15 the tick loop hands over to StartAgain. StartAgain measures the last 15
                ' seconds against the real clock from pauseTime rather than counting timer ticks.
                sbScript.AppendLine("  if((cmin2==0)&&(csec2==15)) {")
                sbScript.AppendLine("      var now = new Date();")
                sbScript.AppendLine("      pauseTime = now.getTime();")
                sbScript.AppendLine("      StartAgain();")
                sbScript.AppendLine("  }  else" & vbTab & "if((cmin2==0)&&(csec2==0)) {")
                sbScript.AppendLine("      location = '" & TimeoutURL & "';")
                sbScript.AppendLine("  }  else if (!stopClock) down=setTimeout('DownRepeat()',1000);")
                sbScript.AppendLine("}")

                sbScript.AppendLine("</script>")

                ' return code to calling routine
                Return sbScript.ToString

            End If

            ' Script could not be built
            Return ""

        Catch ex As Exception
            ' Log error code if can get the debugging flag
            DataServices.ClientErrorMgr(-1, ex.Message.ToString, _
                        "visUtilities - " & ScriptName, _
                        visUtilities.GetDBAppId())
            UnexpectedError = True
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' E.g. "a=1;b=2" becomes ";a=1;b=2;", and "" becomes ";".
    ''' </summary>
    Public Shared Function FormatPayProcessParams(ByVal Parameters As String) As String

        ' Add delimeters to the payment parameter string
        If Left(Parameters, 1) <> ";" Then
            Parameters = ";" & Parameters
        End If

        If Right(Parameters, 1) <> ";" Then
            Parameters = Parameters & ";"
        End If

        Return Parameters

    End Function
    Friend Shared Sub deletePDF(ByVal FilePath As String)

        ' This deletes a pdf file as used by the email utility.

        Try

            System.IO.File.Delete(FilePath)

        Catch ex As Exception

            Exit Sub

        End Try

    End Sub

    ''' <summary>
    ''' Each character is drawn from the cryptographic generator. A CodeLength of 0 or less gives
    ''' "".
    ''' </summary>
    Public Shared Function GenerateActivationCode(ByVal CodeLength As Integer) As String

        Const Characters As String = "0123456789abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"

        Dim CharIndex As Integer
        Dim RandomChar As Char
        Dim Code As New StringBuilder
        Dim RandomBytes(3) As Byte

        Dim Counter As Integer

        Using Generator As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()

            For Counter = 0 To CodeLength - 1

                Generator.GetBytes(RandomBytes)
                ' Four random bytes are taken modulo 62. 2^32 leaves a remainder of 4, so the
                ' first four characters are each more likely than the rest by 1 in about 69
                ' million.
                CharIndex = CInt(BitConverter.ToUInt32(RandomBytes, 0) Mod CUInt(Characters.Length))
                RandomChar = Characters.Substring(CharIndex, 1)

                Code.Append(RandomChar)

            Next

        End Using

        Return Code.ToString

    End Function

    ''' <summary>
    ''' Parses "key=value|key=value", splitting at the first "=" and trimming both sides. " Mode =
    ''' Live |Id=a=b" gives Mode "Live" and Id "a=b". Empty entries are skipped; an entry with no
    ''' "=", or a repeated key, throws.
    ''' </summary>
    Public Shared Function GetBankControlSettings(ByVal ControlSettingString As String) As Dictionary(Of String, String)

        Dim ControlSettings As New Dictionary(Of String, String)
        For Each Value In ControlSettingString.Split({"|"c})
            If Value <> "" Then ControlSettings.Add(Trim(Value.Substring(0, Value.IndexOf("="))), Trim(Value.Substring(Value.IndexOf("=") + 1)))
        Next
        Return ControlSettings

    End Function

    ''' <summary>
    ''' Returns the print-at-home flag: "Y" for PrintAtHome = ALL, "N" for NO, and otherwise
    ''' (default SOME) the cinema's Cinema_strPrint@Home value upper-cased. Sender name, sender
    ''' address and copy address come from appSettings when EmailAlwaysUseWebConfig is Y, else from
    ''' the cinema row. On failure it returns "" and sets Outcome, and the ByRef outputs may not all
    ''' be set.
    ''' </summary>
    Friend Shared Function GetPrintAtHomeDetails(ByVal CinemaID As String, _
                                          ByRef SenderEmailAddress As String, _
                                          ByRef SenderName As String, _
                                          ByRef CopyEmailAddress As String, _
                                          ByRef Outcome As String) As String


        Dim objData As DataServices
        Dim objDS As DataSet

        Dim CinemaOutcome As String = ""
        Dim PrintAtHome As String = ""
        Dim EmailAlwaysUseWebConfig As String
        Dim EmailFromAddress As String = ""
        Dim EmailDisplayName As String = ""
        Dim EmailCopyAddress As String = ""
        Dim PrintAtHomeFlag As String = ""

        objData = GetDataServices()

        Try

            ' System limits printing at home - get cinema setting
            PrintAtHome = UCase(Nz(ConfigurationManager.AppSettings("PrintAtHome"), "SOME"))
            objDS = objData.GetCinemaList("", "", False, False, "", CinemaID, CinemaOutcome)

            If Not objDS Is Nothing Then

                ' System does or does not enable printing at home -
                ' get values from cinema table if some are enabled
                If PrintAtHome = "ALL" Then
                    PrintAtHomeFlag = "Y"
                ElseIf PrintAtHome = "NO" Then
                    PrintAtHomeFlag = "N"
                Else
                    PrintAtHomeFlag = UCase(Nz(objDS.Tables(0).Rows(0).Item("Cinema_strPrint@Home"), ""))

                End If

                ' Now check if user or web config settings for the email sender address,
                ' sender and copy address(es)
                EmailAlwaysUseWebConfig = UCase(Nz(ConfigurationManager.AppSettings("EmailAlwaysUseWebConfig"), ""))

                ' If user config settings are used for the e-mail then use the web.config setting
                ' for the displayname (same for all cinemas), else use the setting read
                ' from the database.
                EmailDisplayName = Nz(ConfigurationManager.AppSettings("EmailDisplayName"), "")
                If EmailAlwaysUseWebConfig = "Y" Then
                    SenderName = EmailDisplayName
                Else
                    SenderName = Nz(objDS.Tables(0).Rows(0).Item("Cinema_strP@H_EmailDisplayName"), "")
                End If

                ' As above for sender and copy addresses
                EmailFromAddress = Nz(ConfigurationManager.AppSettings("EmailFromAddress"), "")
                If EmailAlwaysUseWebConfig = "Y" Then
                    SenderEmailAddress = EmailFromAddress
                Else
                    SenderEmailAddress = Nz(objDS.Tables(0).Rows(0).Item("Cinema_strP@H_EmailFromAddress"), "")
                End If

                ' As above for sender and copy addresses
                EmailCopyAddress = Nz(ConfigurationManager.AppSettings("ConfirmationEmailCopyAddress"), "")
                If EmailAlwaysUseWebConfig = "Y" Then
                    CopyEmailAddress = EmailCopyAddress
                Else
                    CopyEmailAddress = Nz(objDS.Tables(0).Rows(0).Item("Cinema_strP@H_EmailCopyAddress"), "")
                End If

            Else
                Outcome = "No data returned from GetCinemaList"
                Return ""
            End If

            ' return  code to generate print link
            Return PrintAtHomeFlag

        Catch ex As Exception

            Outcome = ex.Message.ToString
            Return ""

        Finally

            If objDS IsNot Nothing Then
                objDS.Dispose()
                objDS = Nothing
            End If

            If objData IsNot Nothing Then
                objData.Dispose()
                objData = Nothing
            End If

        End Try

    End Function

    Private Function GetStringValue(ByVal Attribute As Xml.XmlAttribute) As String

        Dim StringValue As String = String.Empty

        If Attribute IsNot Nothing Then
            StringValue = Nz(Attribute.Value, String.Empty).ToString()
        End If

        Return StringValue

    End Function

    ''' <summary>
    ''' Builds one copy of every &lt;page&gt; in the XML template for each order in the print
    ''' stream: 3 orders and a 2-page template give 6 PDF pages. Sales data whose key matches an
    ''' element id replaces that element's template value. On any failure it returns Nothing, with
    ''' Success False and Outcome set. PrintStreamText, when given, is drawn instead of the print
    ''' stream the order database holds for BrowserSessionId.
    ''' </summary>
    <Obsolete("Method replaced by visWebClient.PrintAtHomePdfGenerator")>
    Public Shared Function pdfCreatePrintAtHome( _
        ByVal Path As String, ByVal CurrentLang As Integer, ByVal BrowserSessionId As String, _
        ByRef ExtraPrintDetails As Hashtable, _
        ByRef Outcome As String, ByRef Success As Boolean, ByVal Preview As Boolean, Optional ByVal PrintStreamText As String = Nothing) As ceTe.DynamicPDF.Document

        Success = False

        Dim objDoc As ceTe.DynamicPDF.Document
        Dim objPage As ceTe.DynamicPDF.Page
        Dim objBarcode As ceTe.DynamicPDF.PageElements.BarCoding.Code39
        Dim objImage As ceTe.DynamicPDF.PageElements.Image
        Dim objTextArea As ceTe.DynamicPDF.PageElements.TextArea
        Dim objXDoc As Xml.XmlDocument = Nothing
        Dim objPageNode As Xml.XmlNode = Nothing
        Dim objPageNodeList As Xml.XmlNodeList = Nothing
        Dim objElementNode As Xml.XmlNode = Nothing
        Dim objElementNodeList As Xml.XmlNodeList = Nothing
        Dim PageSize As ceTe.DynamicPDF.PageSize
        Dim PageOrientation As ceTe.DynamicPDF.PageOrientation
        Dim PageMargins As Single
        Dim TextAreaBorders As Boolean
        Dim i As Integer
        Dim j As Integer

        Dim ImageX As Single
        Dim ImageY As Single
        Dim ImageAngle As Single
        Dim ImageId As String
        Dim ImagePath As String
        Dim ImageFullPath As String

        Dim BarcodeX As Single
        Dim BarcodeY As Single
        Dim BarcodeHeight As Single
        Dim BarcodeWidthRatio As Single
        Dim BarcodeAngle As Single
        Dim BarcodeId As String
        Dim BarcodeValue As String

        Dim TextAreaX As Single
        Dim TextAreaY As Single
        Dim TextAreaAngle As Single
        Dim TextAreaFontSize As Single
        Dim TextAreaHeight As Single
        Dim TextAreaWidth As Single
        Dim TextAreaVAlign As ceTe.DynamicPDF.VAlign
        Dim TextAreaAlign As ceTe.DynamicPDF.TextAlign
        Dim TextAreaColor As ceTe.DynamicPDF.Color
        Dim TextAreaFontLanguage As String
        Dim TextAreaFontName As String
        Dim TextAreaValue As String
        Dim TextAreaDelimeter As String
        Dim TextAreaId As String
        Dim IsDoubleByteText As Boolean = False

        Dim objXMLAttribute As Xml.XmlAttribute
        Dim objPdfFont As ceTe.DynamicPDF.Font
        Dim objTextAreaFont As ceTe.DynamicPDF.Font
        Dim PDFTitle As String = ""
        Dim PDFAuthor As String = ""

        ' Document and page properties
        ' Bookmark properties and collection of documents (if processing multiple
        '    documents from xml data.
        Dim PrintAtHomeOrders As New ArrayList
        Dim SalesInfo As Hashtable
        Dim DigitalSignature As String = ""
        Dim UserPassword As String = ""

        Try

            ExtraPrintDetails = New Hashtable()

            ' Preview with AllowTemplatePreview = Y renders one order with no sales data. Every
            ' element then shows its template value and no print data is read.
            If UCase(Nz(ConfigurationManager.AppSettings("AllowTemplatePreview"), "")) = "Y" And Preview Then
                PrintAtHomeOrders.Add(New Hashtable())
            Else
                pdfLoadSalesData(BrowserSessionId, ExtraPrintDetails, PrintAtHomeOrders, PrintStreamText)

                If PrintAtHomeOrders Is Nothing OrElse PrintAtHomeOrders.Count = 0 Then

                    ' No data returned from database for print at home table.
                    Success = False
                    Outcome = "visUtilities createPDF" & vbCrLf & _
                                "No print data returned from tblOrderPrint. Check visWebClient log."

                    Return Nothing

                End If

            End If


            ' Initialise document and document attributes
            objDoc = New ceTe.DynamicPDF.Document()

            ' Add DB derived information to document attributes
            SalesInfo = PrintAtHomeOrders.Item(0)
            ' Title and author come from pdfTitle and pdfAuthor in the first order only. In
            ' preview both are "".
            pdfInsertSalesData(SalesInfo, "pdfTitle", PDFTitle)
            pdfInsertSalesData(SalesInfo, "pdfAuthor", PDFAuthor)


            objDoc.Creator = "visPrintAtHome.aspx"
            objDoc.Author = PDFAuthor
            objDoc.Title = PDFTitle

            objXDoc = New Xml.XmlDocument()
            objXDoc.XmlResolver = Nothing
            Try
                ' Load XML template for the page
                If CurrentLang = 2 Then

                    ' A per-cinema template PrintAtHome<CinemaID>.xml
                    ' (PrintAtHomeAlt<CinemaID>.xml for language 2) is used when present. A load
                    ' error falls back to the generic file of that language.
                    If System.IO.File.Exists(Path & "Templates/PrintAtHomeAlt" & ExtraPrintDetails("CinemaID") & ".xml") Then
                        objXDoc.Load(Path & "Templates/PrintAtHomeAlt" & ExtraPrintDetails("CinemaID") & ".xml")
                    Else
                        objXDoc.Load(Path & "Templates/PrintAtHomeAlt.xml")
                    End If
                Else
                    If System.IO.File.Exists(Path & "Templates/PrintAtHome" & ExtraPrintDetails("CinemaID") & ".xml") Then
                        objXDoc.Load(Path & "Templates/PrintAtHome" & ExtraPrintDetails("CinemaID") & ".xml")
                    Else
                        objXDoc.Load(Path & "Templates/PrintAtHome.xml")
                    End If
                End If
            Catch ex As Exception
                If CurrentLang = 2 Then
                    objXDoc.Load(Path & "Templates/PrintAtHomeAlt.xml")
                Else
                    objXDoc.Load(Path & "Templates/PrintAtHome.xml")
                End If
            End Try

            ' Drill down to the page node
            objPageNodeList = objXDoc.SelectNodes("pdf/page")

            ' SalesInfo is reused here: it first held order 0 for the document properties,
            ' and now holds each order in turn.
            For Each SalesInfo In PrintAtHomeOrders

                For i = 0 To objPageNodeList.Count - 1

                    ' Current page being processed
                    objPageNode = objPageNodeList.Item(i)

                    ' Get sepcific page properties
                    PageSize = pdfGetPageSize(objPageNode.Attributes("size").Value)
                    PageOrientation = pdfGetPageOrientation(objPageNode.Attributes("orientation").Value)
                    ' size, orientation and the attribute spelled "margains" are required; a
                    ' missing one fails the whole document. The optional attributes below fall
                    ' back to defaults through their Try blocks.
                    PageMargins = CSng(objPageNode.Attributes("margains").Value)
                    Try
                        TextAreaBorders = pdfGetXMLBoolean(objPageNode.Attributes("textareaborders").Value)
                    Catch ex As Exception
                        TextAreaBorders = False
                    End Try

                    objPage = New ceTe.DynamicPDF.Page(PageSize, PageOrientation, PageMargins)

                    ' Add each element in the page to the current page object
                    ' Start with all the images in the page.
                    objElementNodeList = objPageNode.SelectNodes("image")
                    For j = 0 To objElementNodeList.Count - 1

                        ' Current image selected for processing
                        objElementNode = objElementNodeList.Item(j)

                        ImageId = pdfGetXMLString(objElementNode.Attributes("id").Value)
                        ImagePath = pdfGetXMLString(objElementNode.Attributes("path").Value)
                        ' When the sales data has a value for this image id, it replaces the
                        ' template path. Paths are relative to Path.
                        pdfInsertSalesData(SalesInfo, ImageId, ImagePath)
                        ImageFullPath = Path & ImagePath
                        ImageX = pdfGetXMLSingle(objElementNode.Attributes("x").Value)
                        ImageY = pdfGetXMLSingle(objElementNode.Attributes("y").Value)

                        Try
                            ImageAngle = pdfGetXMLSingle(objElementNode.Attributes("angle").Value)
                        Catch ex As Exception
                            ImageAngle = 0
                        End Try

                        objImage = New ceTe.DynamicPDF.PageElements.Image(ImageFullPath, ImageX, ImageY, 1.0)

                        ' Rotate element
                        objImage.Angle = ImageAngle

                        ' Add current image to page
                        objPage.Elements.Add(objImage)

                    Next

                    ' Process barcode objects
                    objElementNodeList = objPageNode.SelectNodes("barcode")
                    For j = 0 To objElementNodeList.Count - 1

                        ' Current barcode selected for processing
                        objElementNode = objElementNodeList.Item(j)

                        BarcodeId = pdfGetXMLString(objElementNode.Attributes("id").Value)
                        BarcodeValue = pdfGetXMLString(objElementNode.Attributes("value").Value)
                        BarcodeX = pdfGetXMLSingle(objElementNode.Attributes("x").Value)
                        BarcodeY = pdfGetXMLSingle(objElementNode.Attributes("y").Value)
                        BarcodeHeight = pdfGetXMLSingle(objElementNode.Attributes("height").Value)

                        Try
                            BarcodeWidthRatio = pdfGetXMLSingle(objElementNode.Attributes("widthRatio").Value)
                        Catch ex As Exception
                            BarcodeWidthRatio = 1.0
                        End Try

                        Try
                            BarcodeAngle = pdfGetXMLSingle(objElementNode.Attributes("angle").Value)
                        Catch ex As Exception
                            BarcodeAngle = 0
                        End Try

                        ' Insert passed value into template area if it has been overwritten
                        pdfInsertSalesData(SalesInfo, BarcodeId, BarcodeValue)

                        ' Get placeholder node and create barcode object from same
                        objBarcode = New ceTe.DynamicPDF.PageElements.BarCoding.Code39(BarcodeValue, _
                                                                        BarcodeX, BarcodeY, _
                                                                            BarcodeHeight, BarcodeWidthRatio)
                        ' Rotate element
                        objBarcode.Angle = BarcodeAngle

                        ' Add current barcode to page
                        objPage.Elements.Add(objBarcode)

                    Next j

                    objElementNodeList = objPageNode.SelectNodes("textarea")
                    For j = 0 To objElementNodeList.Count - 1

                        ' Current text area selected for processing
                        objElementNode = objElementNodeList.Item(j)
                        TextAreaId = pdfGetXMLString(objElementNode.Attributes("id").Value)

                        ' Get font properties
                        TextAreaFontName = pdfGetXMLString(objElementNode.Attributes("truetypefont").Value)
                        TextAreaFontSize = pdfGetXMLSingle(objElementNode.Attributes("fontsize").Value)

                        ' Get text area property for location
                        TextAreaX = pdfGetXMLSingle(objElementNode.Attributes("x").Value)
                        TextAreaY = pdfGetXMLSingle(objElementNode.Attributes("y").Value)
                        TextAreaHeight = pdfGetXMLSingle(objElementNode.Attributes("height").Value)
                        TextAreaWidth = pdfGetXMLSingle(objElementNode.Attributes("width").Value)

                        ' Get text area property for content
                        TextAreaValue = pdfGetXMLString(objElementNode.Attributes("value").Value)

                        ' Get text color (black if not provided)
                        TextAreaColor = ceTe.DynamicPDF.Grayscale.Black
                        objXMLAttribute = objElementNode.Attributes("color")
                        If objXMLAttribute IsNot Nothing Then
                            Dim Value As String = objXMLAttribute.Value
                            If Not String.IsNullOrEmpty(Value) Then
                                TextAreaColor = New ceTe.DynamicPDF.WebColor(Value)
                            End If
                        End If


                        ' Get text area properties and defaults which may not be available
                        Try
                            TextAreaFontLanguage = pdfGetXMLString(objElementNode.Attributes("language").Value)
                        Catch ex As Exception
                            TextAreaFontLanguage = ""
                        End Try

                        Try
                            TextAreaAngle = pdfGetXMLSingle(objElementNode.Attributes("angle").Value)
                        Catch ex As Exception
                            TextAreaAngle = 0
                        End Try

                        Try
                            TextAreaAlign = pdfGetTextareaAlign(objElementNode.Attributes("align").Value)
                        Catch ex As Exception
                            TextAreaAlign = ceTe.DynamicPDF.TextAlign.Left
                        End Try

                        Try
                            TextAreaVAlign = pdfGetTextareaVAlign(objElementNode.Attributes("valign").Value)
                        Catch ex As Exception
                            TextAreaVAlign = ceTe.DynamicPDF.VAlign.Bottom
                        End Try

                        ' These four languages use a built-in CJK font instead of the truetypefont
                        ' file.
                        IsDoubleByteText = False
                        Select Case UCase(TextAreaFontLanguage)
                            Case "SIMPLIFIED CHINESE"
                                objPdfFont = ceTe.DynamicPDF.Font.SinoTypeSongLight
                                IsDoubleByteText = True
                            Case "TRADITIONAL CHINESE"
                                objPdfFont = ceTe.DynamicPDF.Font.MonotypeHeiMedium
                                IsDoubleByteText = True
                            Case "JAPANESE"
                                objPdfFont = ceTe.DynamicPDF.Font.HeiseiKakuGothicW5
                                IsDoubleByteText = True
                            Case "KOREAN"
                                objPdfFont = ceTe.DynamicPDF.Font.HanyangSystemsGothicMedium
                                IsDoubleByteText = True
                        End Select

                        ' Insert passed value into template area if it has been overwritten - may have been done in call to this custom
                        ' routine from the host or previous call.
                        pdfInsertSalesData(SalesInfo, TextAreaId, TextAreaValue)

                        Try
                            TextAreaDelimeter = pdfGetXMLString(objElementNode.Attributes("delimeter").Value)
                        Catch ex As Exception
                            TextAreaDelimeter = ", "
                        End Try

                        ' Repeated keys in the print stream arrive joined with |visDelim| (see
                        ' pdfLoadSalesHash). The template's delimeter attribute, default ", ",
                        ' goes between the values.
                        If TextAreaValue.IndexOf("|visDelim|") > 0 Then
                            TextAreaValue = Replace(TextAreaValue, "|visDelim|", TextAreaDelimeter)
                        End If

                        ' Insert line feed if marker given
                        TextAreaValue = TextAreaValue.Replace("\n", vbCrLf)
                        ' Both \n and \N in the value start a new line.
                        TextAreaValue = TextAreaValue.Replace("\N", vbCrLf)

                        ' Get font to use in text area - use common font if double byte
                        If IsDoubleByteText Then
                            objTextAreaFont = objPdfFont
                        Else
                            ' Other text uses the file named by truetypefont plus ".ttf".
                            objTextAreaFont = New ceTe.DynamicPDF.Text.OpenTypeFont(TextAreaFontName & ".ttf")
                        End If

                        objTextArea = New ceTe.DynamicPDF.PageElements.TextArea( _
                                                TextAreaValue, TextAreaX, TextAreaY, _
                                                TextAreaWidth, TextAreaHeight, _
                                                objTextAreaFont, TextAreaFontSize, TextAreaColor)

                        objTextArea.VAlign = TextAreaVAlign
                        objTextArea.Align = TextAreaAlign

                        objTextArea.Angle = TextAreaAngle

                        ' Add current text area to page
                        objPage.Elements.Add(objTextArea)

                        ' textareaborders = Y outlines each text area with its own bounds, which
                        ' makes the layout boxes visible on the ticket.
                        If TextAreaBorders Then

                            objPage.Elements.Add( _
                                New ceTe.DynamicPDF.PageElements.Rectangle( _
                                                    TextAreaX, TextAreaY, _
                                                    TextAreaWidth, TextAreaHeight, _
                                                    ceTe.DynamicPDF.Grayscale.Black))

                        End If

                    Next j

                    ' Add completed page to document
                    objDoc.Pages.Add(objPage)

                Next


            Next


            ' If returned doc set to null then it wasn't created
            Success = True
            Return objDoc

        Catch ex As Exception

            Outcome = "visUtilities createPDF" & vbCrLf & _
                        ex.Message.ToString
            Success = False
            Return Nothing

        Finally

            If objXDoc IsNot Nothing Then objXDoc = Nothing
            If objPageNodeList IsNot Nothing Then objPageNodeList = Nothing
            If objPageNode IsNot Nothing Then objPageNode = Nothing
            If objElementNodeList IsNot Nothing Then objElementNodeList = Nothing
            If objElementNode IsNot Nothing Then objElementNode = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Replaces Value with the entry whose key matches Id, ignoring case. With no match Value is
    ''' kept, and Nothing becomes "".
    ''' </summary>
    Private Shared Sub pdfInsertSalesData( _
        ByVal SalesData As Hashtable, ByVal Id As String, ByRef Value As String)

        ' If ticket information has been provided by calling routine then use it (for debugging purposes)
        Dim objEnum As System.Collections.IDictionaryEnumerator

        objEnum = SalesData.GetEnumerator()
        objEnum.Reset()
        Do While (objEnum.MoveNext() = True)
            If UCase(objEnum.Key) = UCase(Id) Then Value = CStr(objEnum.Value)
        Loop

        If Value Is Nothing Then Value = ""

    End Sub

    ''' <summary>
    ''' Only "Y", in any case, is True.
    ''' </summary>
    Private Shared Function pdfGetXMLBoolean(ByVal Value As String) As Boolean

        Try
            Value = UCase(Nz(Value, ""))

            If Value = "Y" Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Shared Function pdfGetXMLString(ByVal Value As String) As String

        Try
            Value = Nz(Value, "")

            Return Value

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Non-numeric or missing values give 0. Numbers are read with the current culture's number
    ''' format.
    ''' </summary>
    Private Shared Function pdfGetXMLSingle(ByVal Value As String) As Single

        Try
            Value = Nz(Value, 0)

            If Not IsNumeric(Value) Then
                Return 0
            End If

            Return CSng(Value)

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Anything other than LETTER, in any case, gives A4.
    ''' </summary>
    Private Shared Function pdfGetPageSize(ByVal PageSize As String) As ceTe.DynamicPDF.PageSize

        If UCase(PageSize) = "LETTER" Then
            Return ceTe.DynamicPDF.PageSize.Letter
        Else
            Return ceTe.DynamicPDF.PageSize.A4
        End If

    End Function

    ''' <summary>
    ''' Anything other than LANDSCAPE gives portrait.
    ''' </summary>
    Private Shared Function pdfGetPageOrientation(ByVal PageSize As String) As ceTe.DynamicPDF.PageOrientation

        If UCase(PageSize) = "LANDSCAPE" Then
            Return ceTe.DynamicPDF.PageOrientation.Landscape
        Else
            Return ceTe.DynamicPDF.PageOrientation.Portrait
        End If

    End Function

    ''' <summary>
    ''' CENTRE or CENTER and RIGHT are recognised; anything else is left-aligned.
    ''' </summary>
    Private Shared Function pdfGetTextareaAlign(ByVal Align As String) As ceTe.DynamicPDF.TextAlign

        Select Case UCase(Align)
            Case "CENTRE", "CENTER"
                Return ceTe.DynamicPDF.TextAlign.Center
            Case "RIGHT"
                Return ceTe.DynamicPDF.TextAlign.Right
            Case Else
                Return ceTe.DynamicPDF.TextAlign.Left
        End Select

    End Function

    ''' <summary>
    ''' CENTRE or CENTER and TOP are recognised; anything else is bottom-aligned.
    ''' </summary>
    Private Shared Function pdfGetTextareaVAlign(ByVal Align As String) As ceTe.DynamicPDF.VAlign

        Select Case UCase(Align)
            Case "CENTRE", "CENTER"
                Return ceTe.DynamicPDF.VAlign.Center
            Case "TOP"
                Return ceTe.DynamicPDF.VAlign.Top
            Case Else
                Return ceTe.DynamicPDF.VAlign.Bottom
        End Select

    End Function

    ''' <summary>
    ''' The view stream is split at the section separator. The first section is shared cinema data,
    ''' the last is shared trailing data, and each section between them is one order. Each order's
    ''' table merges the first, its own and the last section, so 3 sections give one order and
    ''' exactly 2 give none. A stream without a section separator becomes a single order.
    ''' ExtraPrintDetails entries are added only for keys the stream lacks.
    ''' </summary>
    Private Shared Sub pdfLoadSalesData( _
        ByVal BrowserSessionId As String, _
        ByRef ExtraPrintDetails As Hashtable, _
        ByRef SalesDataCollection As ArrayList, Optional ByVal PrintStreamText As String = Nothing)

        ' This routine retrieves the pdf print data from the order print table and formats it into a form 
        ' recognised by the Print at home classes.
        Dim SalesData() As String
        Dim SalesDataHash As Hashtable
        Dim PrintStream As String
        Dim Delimeter As String
        Dim SectionDelimeter As String
        Dim SectionData() As String
        Dim Container As Integer
        Dim Key As String
        Dim ExtraDetailValue As String

        ' Only the first character of each separator setting is used for splitting (CChar).
        Delimeter = Nz(ConfigurationManager.AppSettings("PrintstreamSeparator"), "~")
        SectionDelimeter = Nz(ConfigurationManager.AppSettings("PrintstreamSectionSeparator"), "^")

        ' Retrieve view stream - structure is v~<cinema data>^<booking data>^<reward data>^<ecoupon data 1>^<ecoupon data 2>
        PrintStream = If(PrintStreamText, pdfLoadPrintStream("V", BrowserSessionId, ExtraPrintDetails))

        If Not PrintStream = "" Then
            SectionData = PrintStream.Split(CChar(SectionDelimeter))


            ' Only process further if other sections are present
            If SectionData.Length > 1 Then

                ' Loop round for each container of the print stream - at least two
                For Container = 1 To SectionData.Length - 2

                    SalesDataHash = New Hashtable
                    If Left(PrintStream, 1) = Delimeter Then PrintStream = Mid(PrintStream, 2)

                    ' Get view data in hash, then the transaction data, then any reward/ecoupon data
                    SalesData = SectionData(0).Split(CChar(Delimeter))
                    pdfLoadSalesHash(SalesData, SalesDataHash)
                    SalesData = SectionData(Container).Split(CChar(Delimeter))
                    pdfLoadSalesHash(SalesData, SalesDataHash)
                    SalesData = SectionData(SectionData.Length - 1).Split(CChar(Delimeter))
                    pdfLoadSalesHash(SalesData, SalesDataHash)

                    For Each Key In ExtraPrintDetails.Keys
                        If Not SalesDataHash.ContainsKey(Key) Then
                            ExtraDetailValue = ExtraPrintDetails.Item(Key)
                            SalesDataHash.Add(Key, ExtraDetailValue)
                        End If
                    Next

                    SalesDataCollection.Add(SalesDataHash)
                Next
            Else

                SalesDataHash = New Hashtable

                If Left(PrintStream, 1) = Delimeter Then PrintStream = Mid(PrintStream, 2)
                SalesData = PrintStream.Split(CChar(Delimeter))
                pdfLoadSalesHash(SalesData, SalesDataHash)

                For Each Key In ExtraPrintDetails.Keys
                    If Not SalesDataHash.ContainsKey(Key) Then
                        ExtraDetailValue = ExtraPrintDetails.Item(Key)
                        SalesDataHash.Add(Key, ExtraDetailValue)
                    End If
                Next

                SalesDataCollection.Add(SalesDataHash)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Reads "key=value" fields into SalesHash, and a field with no "=" adds nothing. A key seen
    ''' again gets its value appended after "|visDelim|", e.g. "seat=A1" then "seat=A2" gives
    ''' "A1|visDelim|A2".
    ''' </summary>
    Private Shared Sub pdfLoadSalesHash(ByVal SalesData() As String, ByRef SalesHash As Hashtable)

        Dim Section As Integer
        Dim Data() As String
        Dim i As Integer
        Dim IsValue As Boolean
        Dim Entry As String
        Dim Value As String

        For Section = 0 To SalesData.Length - 1
            Data = SalesData(Section).Split(New Char() {"="c}, 2)
            For i = 0 To Data.Length - 1

                If i = 0 Then
                    Entry = Nz(Data(i), "")
                    IsValue = False
                ElseIf i = 1 Then
                    Value = Nz(Data(i), "")
                    IsValue = True
                End If

                ' Add value to hashtable - if it already exists add with an indicator which will replaced be the delimiter inserted between them
                If IsValue Then
                    If SalesHash.ContainsKey(Entry) Then
                        ' Item already exists, Replace prviously entered value with itself + Delimiter parameter
                        SalesHash.Item(Entry) &= "|visDelim|" & Value
                    Else
                        SalesHash.Add(Entry, Value)
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Returns the print stream of the last row the lookup returns. It returns "" when there is no
    ''' row or the lookup fails, and errors are swallowed. Also adds CinemaID, BookingNumber and
    ''' customer details to ExtraPrintDetails, which must not already hold those keys or Add throws.
    ''' </summary>
    Private Shared Function pdfLoadPrintStream( _
        ByVal PrintDocType As String, _
        ByVal BrowserSessionId As String, ByRef ExtraPrintDetails As Hashtable) As String

        Dim objData As DataServices
        Dim objDS As DataSet
        Dim Message As String = ""
        Dim objDR As DataRow
        Dim PrintStream As String = ""
        Dim CinemaID As String
        Dim VBN As String
        Dim EmailAddress As String
        Dim Name As String
        Dim Address1 As String
        Dim Address2 As String
        Dim ZipCode As String

        objData = GetDataServices()
        Try

            objDS = objData.GetPrintStream(BrowserSessionId, _
                                               PrintDocType, Message)

            If Not objDS Is Nothing Then

                ' map ds columns to values 
                If objDS.Tables(0).Rows.Count > 0 Then

                    For Each objDR In objDS.Tables(0).Rows
                        PrintStream = Nz(objDR.Item("OrderP_strPrintSteam"), "")
                        CinemaID = Nz(objDR.Item("OrderP_strCinemaID"), "")
                        VBN = Nz(objDR.Item("OrderP_intVistaBookingNumber"), "")
                        EmailAddress = Nz(objDR.Item("OrderP_strCustomerEmail"), "")
                        Name = Nz(objDR.Item("OrderP_strCustomerName"), "")
                        Address1 = Nz(objDR.Item("OrderP_strCustomerAddress1"), "")
                        Address2 = Nz(objDR.Item("OrderP_strCustomerAddress2"), "")
                        ZipCode = Nz(objDR.Item("OrderP_strCustomerZipCode"), "")
                    Next

                    ' Add context details needed by the order processing software
                    ExtraPrintDetails.Add("CinemaID", CinemaID)
                    ExtraPrintDetails.Add("BookingNumber", VBN)
                    ExtraPrintDetails.Add("CustomerEmail", EmailAddress)
                    ExtraPrintDetails.Add("CustomerName", Name)
                    ExtraPrintDetails.Add("CustomerAddress1", Address1)
                    ExtraPrintDetails.Add("CustomerAddress2", Address2)
                    ExtraPrintDetails.Add("CustomerZipCode", ZipCode)

                End If

            End If

            ' Add cinema email details
            If Not CinemaID = "" Then
                pdfGetCinemaDetails(CinemaID, objData, ExtraPrintDetails)
            End If

        Catch ex As Exception

        Finally

            pdfLoadPrintStream = PrintStream

            If objDS IsNot Nothing Then
                objDS.Dispose()
                objDS = Nothing
            End If

            If objData IsNot Nothing Then
                objData.Dispose()
                objData = Nothing
            End If

        End Try


    End Function

    ''' <summary>
    ''' Adds CinemaEmail and CinemaEmailDisplayName, from appSettings when EmailAlwaysUseWebConfig
    ''' is Y, otherwise from the last matching cinema row. With no row, or on a lookup error,
    ''' neither key is added.
    ''' </summary>
    Private Shared Sub pdfGetCinemaDetails(ByVal CinemaID As String, ByVal objData As DataServices, ByRef ExtraPrintDetails As Hashtable)

        Dim objDs As DataSet
        Dim objDr As DataRow
        Dim Outcome As String
        Dim CinemaEmail As String
        Dim CinemaEmailDisplayName As String
        Dim EmailAlwaysUseWebConfig As String

        ' Cinema email address is always taken to be the from address set in the web config
        EmailAlwaysUseWebConfig = UCase(Nz(ConfigurationManager.AppSettings("EmailAlwaysUseWebConfig"), ""))
        If EmailAlwaysUseWebConfig = "Y" Then

            CinemaEmail = Nz(ConfigurationManager.AppSettings("EmailFromAddress"), "")
            CinemaEmailDisplayName = Nz(ConfigurationManager.AppSettings("EmailDisplayName"), "")
            ExtraPrintDetails.Add("CinemaEmail", CinemaEmail)
            ExtraPrintDetails.Add("CinemaEmailDisplayName", CinemaEmailDisplayName)

        Else

            ' Get data
            Outcome = ""

            Try
                EmailAlwaysUseWebConfig = UCase(Nz(ConfigurationManager.AppSettings("EmailAlwaysUseWebConfig"), ""))

                objDs = objData.GetCinemaList("", "", False, False, "", CinemaID, Outcome)

                If objDs IsNot Nothing Then
                    If objDs.Tables(0).Rows.Count > 0 Then
                        For Each objDr In objDs.Tables(0).Rows
                            CinemaEmail = Nz(objDr.Item("Cinema_strP@H_EmailFromAddress"), "")
                            CinemaEmailDisplayName = Nz(objDr.Item("Cinema_strP@H_EmailDisplayName"), "")
                        Next
                        ExtraPrintDetails.Add("CinemaEmail", CinemaEmail)
                        ExtraPrintDetails.Add("CinemaEmailDisplayName", CinemaEmailDisplayName)
                    End If
                End If

            Catch ex As Exception

            Finally

                If objDs IsNot Nothing Then
                    objDs.Dispose()
                    objDs = Nothing
                End If

            End Try

        End If

    End Sub
    ''' <summary>
    ''' Returns False instead of throwing when no response is available. An Expiration in the past
    ''' makes the browser drop the cookie.
    ''' </summary>
    Public Shared Function CreateCookie(ByVal Name As String, ByVal Value As String, ByVal Expiration As Date) As Boolean
        Dim Result As Boolean = True
        Try
            Dim objCookie As HttpCookie = New HttpCookie(Name, Value)
            objCookie.Expires = Expiration
            HttpContext.Current.Response.Cookies.Add(objCookie)
            objCookie = Nothing
        Catch ex As Exception
            Result = False
        End Try
        Return Result
    End Function

    Public Shared Function ReadCookie(ByVal Name As String) As String
        Dim Result As String = String.Empty
        Try
            Dim objCookie As HttpCookie = HttpContext.Current.Request.Cookies(Name)
            If objCookie Is Nothing = False Then
                Result = objCookie.Value
            End If
            objCookie = Nothing
        Catch ex As Exception
            Result = String.Empty
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Result is a String, so callers receive "True" or "False". A cookie the request did not send
    ''' is left alone, and the result is still "True".
    ''' </summary>
    Public Shared Function DeleteCookie(ByVal Name As String) As String
        Dim Result As String = True
        Try

            Dim objCookie As HttpCookie = HttpContext.Current.Request.Cookies(Name)
            If Not objCookie Is Nothing Then
                ' An expiry one day in the past tells the browser to discard the cookie.
                objCookie.Expires = DateTime.Now.AddDays(-1)
                HttpContext.Current.Response.Cookies.Add(objCookie)
            End If

        Catch ex As Exception
            Result = False
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns every calendar day from startDate's date up to endDate, both ends included. A start
    ''' on day 1 at 15:00 and an end on day 3 at 00:00 give days 1, 2 and 3 at midnight. A start on
    ''' a later day than the end gives an empty list.
    ''' </summary>
    Friend Shared Function DateRange(startDate As DateTime, endDate As DateTime) As IEnumerable(Of DateTime)
        Dim dates As New List(Of DateTime)
        Dim currentDate = startDate.Date
        Do Until currentDate > endDate
            dates.Add(currentDate)
            currentDate = currentDate.AddDays(1)
        Loop
        Return dates
    End Function
End Class
