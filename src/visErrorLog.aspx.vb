' Shows an admin view of tblLogVistaWebClient entries as a server-built HTML table, filtered by
' three drop-down lists. On each request Page_Load sets the logging app ID and the page title. It
' fills the lists only on the first request, then rebuilds the table through DisplayErrors.
' DisplayErrors builds the SQL from the current selections, runs it through DataServices and
' renders either a header plus one row per entry, or a single message row. A Page_Load exception
' or a non-"OK" query status sets mblnUnexpectedErr, and the Finally block then redirects to
' visError.aspx.
Imports System.Configuration
Imports System.Web
Imports System.Web.UI.WebControls
Imports Vista.Connect.WebClient
Imports Vista.Connect.WebClient.DataServices

Public Class visErrorLog
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Controller for visErrorLog.aspx.
    ''' </summary>

    Private Const className = "visErrorLog"

    ''' <summary>
    ''' Set by Page_Load's Catch or by DisplayErrors on a non-"OK" query status; Page_Load's Finally
    ''' redirects when it is True.
    ''' </summary>
    Private mblnUnexpectedErr As Boolean
    ''' <summary>
    ''' App ID for ClientErrorMgr; the AppSettings value, falling back to "VistaWebClient".
    ''' </summary>
    Private mstrConfigUtilAppID As String
    Private mstrCurrentLang As String

#Region "Page Region"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Runs first so the Catch below already has an app ID to log with.
            Call InitClassLevelStrings()

            ' List items persist across postbacks, so adding them again would duplicate each
            ' entry.
            If Not IsPostBack Then
                Call InitLists()
            End If
            ' Runs on every request so the table always reflects the current drop-down selections.
            Call DisplayErrors()

        Catch ex As Exception
            ' Unexpected error. 
            ClientErrorMgr(-1, ex.Message.ToString, className & " - Page_Load", mstrConfigUtilAppID)
            mblnUnexpectedErr = True

        Finally
            If Me.mblnUnexpectedErr Then
                Response.Redirect("visError.aspx")
            End If

        End Try
    End Sub

#End Region


#Region "Form setup and database interaction and population routines"

    Private Sub InitClassLevelStrings()
        '---------------------------
        'Purpose: Initialize module-level strings.
        'Inputs:  None
        'Outputs: None.
        '---------------------------

        ' Get ID for logging purposes
        Try
            ' Both a null setting and a failed read end with the same "VistaWebClient" ID.
            mstrConfigUtilAppID = Nz(System.Configuration.ConfigurationManager.AppSettings("WebClientAppID"), "VistaWebClient")
        Catch ex As Exception
            mstrConfigUtilAppID = "VistaWebClient"
        End Try

        PageTitle.Text = ReadText("visCommon", "1", "WebSiteTitle", "")

    End Sub

    ''' <summary>
    ''' Each list starts with "All" at index 0, and DisplayErrors treats index 0 as "no filter", so
    ''' "All" must stay first.
    ''' </summary>
    Private Sub InitLists()
        '-----------------------------------
        'Purpose: Initialize drop-down lists.
        'Inputs:  None.
        'Outputs: None.
        '------------------------------------

        '--Error Type list:
        ddlErrorLogType.Items.Add("All")
        ' This text is matched verbatim against Log_strLoggingMethod.
        ddlErrorLogType.Items.Add("Post Charge Error")

        '--Number to display list
        ddlNumDisplay.Items.Add("All")
        ' "All" is not numeric, so DisplayErrors maps it to TOP 100 PERCENT.
        ddlNumDisplay.Items.Add("10")
        ddlNumDisplay.Items.Add("20")
        ddlNumDisplay.Items.Add("50")

        '--Error class list:
        ddlErrorLogClass.Items.Add("All")
        ' These texts are matched verbatim against Log_strSalesChannel.
        ddlErrorLogClass.Items.Add("WWW")
        ddlErrorLogClass.Items.Add("WWW - UI")
        ddlErrorLogClass.Items.Add("CallCentre")
    End Sub

#End Region


#Region "Controller-Specific Routines"

    ''' <summary>
    ''' Builds and runs the filtered query and redraws tblErrorLog from scratch. A non-"OK" status
    ''' returns early with the flag set; a Nothing dataset, an empty result or any exception each
    ''' leave a single message row.
    ''' </summary>
    Private Sub DisplayErrors()
        '------------------------------
        'Purpose: Display errors.
        'Inputs:  None.
        'Outputs: None.
        '-------------------------------

        Dim objDataServices As DataServices = GetDataServices()
        Dim strNumToDisplay As String
        Dim intNumConditions As Integer
        Dim dr As DataRow
        Dim dsErrorLog As DataSet
        Dim strCurrentDate As String
        Dim row As TableRow
        Dim cell As TableCell
        Dim lblText As Label
        Dim strSQL As String
        Dim strErrorMessage As String

        Try
            ' Numeric choices pass through CInt then CStr, so only an integer reaches the SQL;
            ' "20" yields "SELECT TOP 20 * FROM tblLogVistaWebClient".
            If Not IsNumeric(ddlNumDisplay.SelectedItem.Text) Then
                strNumToDisplay = "100 PERCENT"
            Else
                strNumToDisplay = CStr(CInt(ddlNumDisplay.SelectedItem.Text))
            End If

            strSQL = "SELECT TOP " & strNumToDisplay & " * FROM tblLogVistaWebClient"

            '--Handle error type selection. 
            If ddlErrorLogType.SelectedIndex <> 0 Then
                ' Single quotes are doubled for the SQL literal, e.g. "... WHERE
                ' Log_strLoggingMethod = 'Post Charge Error'".
                strSQL = strSQL & " WHERE Log_strLoggingMethod = '" & ddlErrorLogType.SelectedItem.Text.Replace("'", "''") & "'"
                intNumConditions = intNumConditions + 1
            End If

            '--Handle error class selection.
            If ddlErrorLogClass.SelectedIndex <> 0 Then
                ' The condition count decides between WHERE and AND; with both filters set the SQL
                ' reads "... WHERE Log_strLoggingMethod = 'Post Charge Error' AND
                ' Log_strSalesChannel = 'WWW'".
                If intNumConditions = 0 Then
                    strSQL = strSQL & " WHERE "
                Else
                    strSQL = strSQL & " AND "
                End If
                strSQL = strSQL & "Log_strSalesChannel = '" & ddlErrorLogClass.SelectedItem.Text.Replace("'", "''") & "'"
                intNumConditions = intNumConditions + 1
            End If
            ' Newest entries come first, and equal timestamps sit next to each other, which the
            ' spacer-row grouping below relies on.
            strSQL = strSQL & " ORDER BY Log_dtmDateTime DESC"

            dsErrorLog = objDataServices.GetSQLDataSet(strSQL, strErrorMessage)
            ' Returns without touching the table; Page_Load's Finally then redirects because the
            ' flag is set.
            If strErrorMessage <> "OK" Then
                mblnUnexpectedErr = True
                Exit Sub
            ElseIf dsErrorLog Is Nothing Then
                '--No results found. 

                With tblErrorLog
                    ' A Nothing dataset gets one row made of a 5px spacer cell and a message cell.
                    .Rows.Clear()
                    .BorderStyle = BorderStyle.None
                    row = New TableRow
                    cell = New TableCell
                    cell.Width = Unit.Pixel(5)
                    row.Cells.Add(cell)

                    '--"No errors to display"
                    cell = New TableCell
                    lblText = New Label
                    lblText.Text = "No errors to display."
                    lblText.CssClass = "ErrorLogTableText"
                    cell.Controls.Add(lblText)
                    row.Cells.Add(cell)
                    .Rows.Add(row)

                End With ' tblErrorLog

                Exit Sub

            End If

            '--Populate table with errors.
            With tblErrorLog

                ' Each of the three header columns is preceded by a 5px spacer cell, giving six
                ' cells that the data rows mirror.
                .Rows.Clear()

                'Header row:
                row = New TableRow
                row.CssClass = "ErrorLogDetailHeaderRow"

                '--Date/Time column
                cell = New TableCell
                cell.Width = Unit.Pixel(5)
                row.Cells.Add(cell)
                cell = New TableCell
                cell.Width = Unit.Pixel(200)
                lblText = New Label
                lblText.CssClass = "ErrorLogTableHeaderText"
                lblText.Text = "Log Date/Time"
                cell.Controls.Add(lblText)
                row.Cells.Add(cell)

                '--Source column:
                cell = New TableCell
                cell.Width = Unit.Pixel(5)
                row.Cells.Add(cell)
                cell = New TableCell
                cell.Width = Unit.Pixel(210)
                lblText = New Label
                lblText.CssClass = "ErrorLogTableHeaderText"
                lblText.Text = "Source"
                cell.Controls.Add(lblText)
                row.Cells.Add(cell)

                '--Error detail column:
                cell = New TableCell
                cell.Width = Unit.Pixel(5)
                row.Cells.Add(cell)
                cell = New TableCell
                cell.Width = Unit.Pixel(325)
                lblText = New Label
                lblText.CssClass = "ErrorLogTableHeaderText"
                lblText.Text = "Error Detail"
                cell.Controls.Add(lblText)
                row.Cells.Add(cell)
                .Rows.Add(row)

                ' An empty result discards the header just added and shows the same single message
                ' row as a Nothing dataset.
                If dsErrorLog.Tables(0).Rows.Count = 0 Then
                    '--Display "No errors"
                    .Rows.Clear()
                    .BorderStyle = BorderStyle.None
                    row = New TableRow
                    cell = New TableCell
                    cell.Width = Unit.Pixel(5)
                    row.Cells.Add(cell)

                    '--"No errors to display"
                    cell = New TableCell
                    lblText = New Label
                    lblText.Text = "No errors to display."
                    lblText.CssClass = "ErrorLogTableText"
                    cell.Controls.Add(lblText)
                    row.Cells.Add(cell)
                    .Rows.Add(row)
                    Exit Sub
                End If
                ' Holds the previous entry's timestamp; starting at "" means the first entry also
                ' gets a 10px spacer row above it. Timestamps A, A, B render as spacer, A, A,
                ' spacer, B.
                strCurrentDate = ""
                For Each dr In dsErrorLog.Tables(0).Rows

                    '--If new datetime, add blank row at start.
                    If strCurrentDate <> Nz(dr("Log_dtmDateTime"), "") Then
                        row = New TableRow
                        row.Height = Unit.Pixel(10)
                        .Rows.Add(row)
                    End If

                    '--Put each new error log entry on different row:
                    row = New TableRow
                    row.Height = Unit.Pixel(15)

                    '--Log_dtmDateTime column:
                    cell = New TableCell
                    cell.ColumnSpan = 1
                    row.Cells.Add(cell)
                    cell = New TableCell
                    cell.ColumnSpan = 1
                    lblText = New Label
                    lblText.CssClass = "ErrorLogTableText"
                    strCurrentDate = CStr(Nz(dr("Log_dtmDateTime"), ""))
                    ' Values are HTML-encoded, and the literal <BR> tags are added only
                    ' afterwards, so only those tags render as markup.
                    lblText.Text = HttpUtility.HtmlEncode(strCurrentDate)
                    cell.VerticalAlign = VerticalAlign.Top
                    cell.Controls.Add(lblText)

                    row.Cells.Add(cell)

                    '--Log_strSource column
                    cell = New TableCell
                    cell.ColumnSpan = 1
                    row.Cells.Add(cell)

                    cell = New TableCell
                    cell.ColumnSpan = 1
                    lblText = New Label
                    lblText.CssClass = "ErrorLogTableText"
                    ' Server, version and source are stacked on three lines, with
                    ' Log_strLoggingMethod used in place of a null Log_strSource.
                    lblText.Text = "Server: " & HttpUtility.HtmlEncode(CStr(Nz(dr("Log_strServerName"), ""))) & "<BR>Version: " & HttpUtility.HtmlEncode(CStr(Nz(dr("Log_strVersion"), ""))) & "<BR>" & HttpUtility.HtmlEncode(CStr(Nz(dr("Log_strSource"), Nz(dr("Log_strLoggingMethod"), ""))))
                    cell.VerticalAlign = VerticalAlign.Top
                    cell.Controls.Add(lblText)
                    row.Cells.Add(cell)

                    '--Error_strDetail column:
                    cell = New TableCell
                    cell.ColumnSpan = 1
                    row.Cells.Add(cell)

                    cell = New TableCell
                    cell.ColumnSpan = 1
                    lblText = New Label
                    lblText.CssClass = "ErrorLogTableText"
                    ' Pipe separators in the ticket detail become line breaks; HtmlEncode leaves
                    ' "|" unchanged, so the Replace still finds them.
                    lblText.Text = HttpUtility.HtmlEncode(CStr(Nz(dr("Log_strDetail"), ""))) & "<BR>" & HttpUtility.HtmlEncode(CStr(Nz(dr("Log_strTicketDetail"), ""))).Replace("|", "<BR>")
                    cell.VerticalAlign = VerticalAlign.Top
                    cell.Controls.Add(lblText)
                    row.Cells.Add(cell)

                    .Rows.Add(row)
                Next dr
            End With ' tblErrorLog
        Catch ex As Exception
            '--Catches error if no connection to database.
            With tblErrorLog
                ' Any exception, including a lookup or database failure, replaces the table with a
                ' message; mblnUnexpectedErr is not set here, so no redirect follows.
                .Rows.Clear()
                .BorderStyle = BorderStyle.None
                row = New TableRow
                cell = New TableCell
                cell.Width = Unit.Pixel(5)
                row.Cells.Add(cell)

                '--"Cannot display errors..."
                cell = New TableCell
                lblText = New Label
                lblText.Text = "Cannot display errors. Check your connection to the database."
                lblText.CssClass = "ErrorLogTableText"
                cell.Controls.Add(lblText)
                row.Cells.Add(cell)
                .Rows.Add(row)
            End With
        End Try

    End Sub

#End Region

End Class
