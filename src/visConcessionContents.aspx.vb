' Shows a fixed loyalty-only notice for concessions in a popup-style page. Page_Load runs three
' steps in order: InitClassLevelStrings sets the language code, InitLang uses that code for the
' title, and DisplayLoyaltyOnlyInfo appends rows to tblConcessionInfo. The rows are a header row
' of five empty cells, an empty title row, the instruction text, three spacer rows and a link that
' closes the window. All text comes from visUtilities.ReadText, keyed by a section name, the
' language code and an entry name.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class visConcessionContents
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Used as the ReadText section name for this page's own text entries.
    ''' </summary>
    Private Const className As String = "visConcessionContents"
    ''' <summary>
    ''' Always "1" or "2" after InitClassLevelStrings runs, and the later steps depend on it being
    ''' set first.
    ''' </summary>
    Private mstrCurrentLang As String
    Private mstrConfigUtilAppID As String

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitClassLevelStrings()
        InitLang()
        DisplayLoyaltyOnlyInfo()
    End Sub

    Private Sub InitClassLevelStrings()
        '-- Get Configuration Util App ID from web.config
        Try
            ' If reading the settings throws, the catch block assigns the same fallback ID that
            ' the Nz call is given.
            mstrConfigUtilAppID = visUtilities.Nz(System.Configuration.ConfigurationManager.AppSettings("WebClientAppID"), "CalrevelWebClient")
        Catch ex As Exception
            mstrConfigUtilAppID = "CalrevelWebClient"
        End Try
        '--get the current language from the query string
        Try
            ' Only the exact setting "Y" enables the query-string language; any other value, or a
            ' missing one, fixes the language at "1".
            If System.Configuration.ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
                mstrCurrentLang = Request.QueryString("visLang")
                ' Any value other than "1" or "2" falls back to "1"; for example, visLang=3 or a
                ' missing visLang gives "1", and visLang=2 gives "2". A Nothing value compares
                ' equal to "" in VB, so the non-short-circuit Or does not throw.
                If mstrCurrentLang = "" Or mstrCurrentLang Is Nothing Or (mstrCurrentLang <> "1" And mstrCurrentLang <> "2") Then
                    mstrCurrentLang = "1"
                End If
            Else
                mstrCurrentLang = "1"
            End If
        Catch ErrObj As Exception
            ' Any exception while reading settings or the query string also leaves the language at
            ' "1".
            mstrCurrentLang = "1"
        End Try
    End Sub

    Private Sub InitLang()
        ' The title comes from the shared "visCommon" section, not from this page's className
        ' section.
        PageTitle.Text = visUtilities.ReadText("visCommon", mstrCurrentLang, "WebSiteTitle", "")
    End Sub

    Private Sub DisplayLoyaltyOnlyInfo()
        Dim objCell As System.Web.UI.WebControls.TableCell
        Dim objRow As System.Web.UI.WebControls.TableRow
        Dim objTable As System.Web.UI.WebControls.Table
        Dim objAnchor As System.Web.UI.HtmlControls.HtmlAnchor
        ' objTable and tblConcessionInfo refer to the same control, so rows added through either
        ' one land in the same table.
        objTable = tblConcessionInfo
        '-- Add blank cells at end of table header
        objRow = New TableRow()
        objCell = New TableCell()
        objRow.Cells.Add(objCell)
        objCell = New TableCell()
        objRow.Cells.Add(objCell)
        objCell = New TableCell()
        objRow.Cells.Add(objCell)
        objCell = New TableCell()
        objRow.Cells.Add(objCell)
        objCell = New TableCell()
        objRow.Cells.Add(objCell)
        tblConcessionInfo.Rows.Add(objRow)
        '-- Add the table title
        objRow = New TableRow()
        ' The title row gets its styling from the CSS class but has no text set here.
        objCell = New TableCell()
        objCell.ColumnSpan = 5
        objCell.CssClass = "PTicketHeader"
        objRow.Cells.Add(objCell)
        objTable.Rows.Add(objRow)
        '-- Add the instructions text
        objRow = New TableRow()
        objCell = New TableCell()
        objCell.CssClass = "PTicketBlurbText"
        objCell.ColumnSpan = 5
        objCell.Text = visUtilities.ReadText(className, mstrCurrentLang, "lblLoyaltyOnly", "")
        objRow.Cells.Add(objCell)
        objTable.Rows.Add(objRow)
        '-- Add a few white rows
        objRow = New TableRow()
        ' The spacer rows get their height only from this CSS class, so the name must match the
        ' stylesheet exactly.
        objRow.CssClass = "5PxHeighDONOTCHANGE"
        objCell = New TableCell()
        objCell.ColumnSpan = 5
        objRow.Cells.Add(objCell)
        objTable.Rows.Add(objRow)
        objRow = New TableRow()
        objRow.CssClass = "5PxHeighDONOTCHANGE"
        objCell = New TableCell()
        objCell.ColumnSpan = 5
        objRow.Cells.Add(objCell)
        objTable.Rows.Add(objRow)
        objRow = New TableRow()
        objRow.CssClass = "5PxHeighDONOTCHANGE"
        objCell = New TableCell()
        objCell.ColumnSpan = 5
        objRow.Cells.Add(objCell)
        objTable.Rows.Add(objRow)
        '-- Add the page exit link
        objRow = New TableRow()
        objCell = New TableCell()
        objCell.ColumnSpan = 5
        objAnchor = New HtmlControls.HtmlAnchor()
        objAnchor.InnerHtml = visUtilities.ReadText(className, mstrCurrentLang, "lnkCloseWindow", "")
        ' The lowercase-insensitive "Class" attribute is written directly because HtmlAnchor has
        ' no CssClass property.
        objAnchor.Attributes.Add("Class", "StandardLink")
        '-- Add Javascript
        objAnchor.HRef = "javascript:window.close();"
        objCell.Controls.Add(objAnchor)
        objRow.Cells.Add(objCell)
        objTable.Rows.Add(objRow)
        ' This clears only the local reference; the table and its new rows stay on the page.
        objTable = Nothing
    End Sub


End Class
