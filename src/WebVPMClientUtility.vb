' Holds bank display data, which is name/value pairs stored as XML in the session, and renders
' name/value XML as an HTML table. GetBankDisplayData deserializes the XML under
' BankDisplayDataXmlSessionKey into DisplayData and DataItem objects and can translate each name
' through the Confirmation language section. IsDisplayDataAvailable guards that read and
' ClearBankDisplayData empties the entry. GetDisplayDataAsHTML builds its own XML string in code
' rather than reading the session. It then parses that string and shows any yyyyMMddHHmmss value
' as a localized date and time.
Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Web
Imports System.Xml.Serialization

Imports Vista
Imports Language = Vista.Web.Language.LanguageManager

Public Class WebVPMClientUtility

    Public Const BankDisplayDataXmlSessionKey As String = "BankDisplayDataXml"

    Private Const LanguageSectionName As String = "Confirmation"

    ''' <summary>
    ''' Serves as the XmlSerializer root type: each child DataItem element fills one entry of
    ''' DataItems.
    ''' </summary>
    Class DisplayData
        Private _DataItems As DataItem()

        <XmlElement("DataItem")>
        Public Property DataItems() As DataItem()
            Get
                Return _DataItems
            End Get
            Set(ByVal Value As DataItem())
                _DataItems = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Name and Value map to attributes, matching elements of the form &lt;DataItem Name="..."
    ''' Value="..." /&gt;.
    ''' </summary>
    Class DataItem
        Private _Name As String
        Private _Value As String

        <XmlAttribute()>
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property

        <XmlAttribute()>
        Public Property Value() As String
            Get
                Return _Value
            End Get
            Set(ByVal Value As String)
                _Value = Value
            End Set
        End Property
    End Class

    Public Shared Function GetDisplayDataAsHTML(Language As String) As String
        Dim result = String.Empty

        ' Holds three items. The middle value is the current local time in yyyyMMddHHmmss, the
        ' same format the loop below treats as a date.
        Dim tempDisplayData As String = "<DisplayData><DataItem Name=""Payment Response Description"" Value=""" +
                                        "ACCEPTED" + """ /><DataItem Name=""Payment Date/Time"" Value=""" +
                                        DateTime.Now.ToString("yyyyMMddHHmmss") +
                                        """ /><DataItem Name=""Card Number"" Value=""411111......" + "1111" +
                                        """ /></DisplayData>"

        Dim tableCSS As String = "BankDisplayDataTable"
        Dim nameCSS As String = "BankDisplayDataName"
        Dim valueCSS As String = "BankDisplayDataValue"

        If Not String.IsNullOrEmpty(tempDisplayData) Then
            Try
                Dim bankDisplayDataXml As New XmlDocument
                Dim displayDataBuilder As New StringBuilder
                Dim rows As Integer = 0
                Dim tempDate As DateTime
                Dim isDate As Boolean
                bankDisplayDataXml.LoadXml(tempDisplayData)

                ' Each child element becomes one row. A child without a Name or Value attribute
                ' throws, and the catch then returns an empty string.
                For Each field As XmlNode In bankDisplayDataXml.DocumentElement.ChildNodes
                    Dim fieldName As String = field.Attributes("Name").Value
                    Dim fieldValue As String = field.Attributes("Value").Value

                    tempDate = Nothing
                    ' The Payment Date/Time value parses here, while "ACCEPTED" and the card
                    ' number fail and are shown unchanged.
                    isDate = TryParseDate(fieldValue, "yyyyMMddHHmmss", tempDate)
                    ' Comparing against Nothing compares against Date.MinValue, so a parsed
                    ' minimum date is left unformatted.
                    If isDate And tempDate <> Nothing Then
                        fieldValue = visUtilities.GetDate(tempDate, Language, False) + " " + visUtilities.FormatTime(tempDate)
                    End If

                    ' The table opens on the first row and closes when the row count reaches the
                    ' child count, so a document with no children gives an empty string.
                    If rows = 0 Then
                        displayDataBuilder.AppendFormat("<table class=""{0}"">", tableCSS)
                    End If
                    displayDataBuilder.Append("<tr>")
                    displayDataBuilder.AppendFormat("<td class=""{0}"">{1}</td>", nameCSS, fieldName)
                    displayDataBuilder.AppendFormat("<td class=""{0}"">{1}</td>", valueCSS, fieldValue)
                    displayDataBuilder.Append("</tr>")
                    rows = rows + 1
                    If rows = bankDisplayDataXml.DocumentElement.ChildNodes.Count Then
                        displayDataBuilder.Append("</table>")
                    End If
                Next

                result = displayDataBuilder.ToString
                bankDisplayDataXml = Nothing
                displayDataBuilder = Nothing
            Catch ex As Exception
                result = String.Empty
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing when the session has no entry. When translateNames is True, each Name is
    ''' looked up in the Confirmation section, with the name passed as both key and third argument.
    ''' </summary>
    Public Shared Function GetBankDisplayData(Optional translateNames As Boolean = True) As DisplayData

        If Not IsDisplayDataAvailable() Then
            Return Nothing
        End If

        Dim serializer As New XmlSerializer(GetType(DisplayData))
        Dim sessionDisplayData = HttpContext.Current.Session.Item(BankDisplayDataXmlSessionKey)
        Dim result As New DisplayData()

        ' The session value goes through CStr and is read as UTF-8 XML; malformed XML makes
        ' Deserialize throw InvalidOperationException.
        Using xmlDoc As New MemoryStream(Encoding.UTF8.GetBytes(CStr(sessionDisplayData)))
            ' Replaces the empty DisplayData created above with the deserialized object.
            result = serializer.Deserialize(xmlDoc)
        End Using

        If (translateNames) Then
            For Each row In result.DataItems
                row.Name = Language.GetText(LanguageSectionName, row.Name, row.Name)
            Next
        End If

        Return result
    End Function

    Public Shared Function IsDisplayDataAvailable() As Boolean
        ' Needs a current HTTP context with session state. Without one, HttpContext.Current or
        ' Session is Nothing and this line throws.
        Return Not HttpContext.Current.Session.Item(BankDisplayDataXmlSessionKey) Is Nothing
    End Function

    ''' <summary>
    ''' Matches the whole string exactly against DateFormat using invariant culture. Any failure,
    ''' including a Nothing string, is caught and returns False with DateOutput set to
    ''' Date.MinValue.
    ''' </summary>
    Public Shared Function TryParseDate(ByVal DateString As String, ByVal DateFormat As String, ByRef DateOutput As Date) As Boolean
        Dim result As Boolean = False
        DateOutput = Nothing
        Try
            DateOutput = DateTime.ParseExact(DateString, DateFormat, CultureInfo.InvariantCulture)
            result = True
        Catch ex As Exception
            DateOutput = Nothing
        End Try
        Return result
    End Function

    Public Shared Sub ClearBankDisplayData()
        ' After this, IsDisplayDataAvailable returns False and GetBankDisplayData returns Nothing.
        HttpContext.Current.Session.Item(BankDisplayDataXmlSessionKey) = Nothing
    End Sub

End Class
