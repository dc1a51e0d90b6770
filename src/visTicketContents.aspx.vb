' Renders a details page for one ticket selection into the single server table tblTicketInfo,
' choosing the content from the visMode request value: a normal package's tickets and items, a
' voucher's barcodes, loyalty text, or voucher-entry text. Page_Load first fixes the language from
' web.config and the query string, then GetTicketInfo reads the ids, calls one DataServices method
' for the chosen mode and collects the rows into hashtables or a list. It then hands them to
' exactly one Display method. Every Display method appends rows to the same table, takes its
' labels from visUtilities.ReadText under this class's section and the current language, and ends
' with a link that closes the browser window. mstrCurrentLang is the shared state that every
' rendering step reads, so it must be set before any of them runs.
Imports Vista.Connect.WebClient
Imports System.Configuration
Imports Vista.Connect.WebClient.DataServices
Imports System.Web.UI.WebControls

''' <summary>
''' Page_Load does not test IsPostBack, so every request, postbacks included, rebuilds the table
''' from the request values.
''' </summary>
Public Class visTicketContents
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Bound to the page's literal control; InitLang writes the localized site title into it.
    ''' </summary>
    Protected WithEvents PageTitle As System.Web.UI.WebControls.Literal
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' The only output container: each Display method aliases this table and appends rows to it, so
    ''' calling more than one in a request would stack their layouts.
    ''' </summary>
    Protected WithEvents tblTicketInfo As System.Web.UI.WebControls.Table

#Region "Private Local Variables"
    ''' <summary>
    ''' Serves both as the ReadText section for this page's labels and as the prefix of the error
    ''' source passed to ClientErrorMgr, so renaming it changes which text resources are found.
    ''' </summary>
    Private Const className As String = "visTicketContents"

    ''' <summary>
    ''' Holds "1" or "2" once InitClassLevelStrings has run; the CType(..., Double) = 2 tests
    ''' throughout the page depend on that, because a non-numeric value would make the conversion
    ''' throw.
    ''' </summary>
    Private mstrCurrentLang As String
    ''' <summary>
    ''' Set by InitClassLevelStrings from the WebClientAppID setting, with VistaWebClient as the
    ''' fallback when reading it throws.
    ''' </summary>
    Private mstrConfigUtilAppID As String

#End Region

#Region " Web Form Designer Generated Code "

    Private designerPlaceholderDeclaration As System.Object

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' Runs before Page_Load; InitializeComponent is empty, so this step adds nothing to the
    ''' output.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    ''' <summary>
    ''' The order matters: InitClassLevelStrings sets mstrCurrentLang, which InitLang and every
    ''' rendering path read, so both must run before GetTicketInfo.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        InitClassLevelStrings()
        InitLang()

        ' The Boolean result is discarded; a failed data call shows up only as a table with no
        ' rows.
        GetTicketInfo()

    End Sub

    ''' <summary>
    ''' Reads the ids and mode, picks a branch on visMode, calls the matching DataServices method
    ''' and passes what it collected to one Display method. A missing dataset or a status other than
    ''' OK returns False before anything is drawn, and the Finally block disposes the dataset and
    ''' the service on each of those exits, as well as after Exit Try or an exception.
    ''' </summary>
    Private Function GetTicketInfo() As Boolean
        ' Obtained before the Try, so a failure while getting the service is neither caught nor
        ' logged here and propagates to the page.
        Dim objDataServices As Vista.Connect.WebClient.DataServices = visUtilities.GetDataServices()
        Dim dr As System.Data.DataRow
        Dim ds As System.Data.DataSet
        ' Keyed by the display name chosen for the current language, with the Integer quantity as
        ' value; both stay Nothing until a row of their type arrives.
        Dim objTickets As System.Collections.Hashtable
        Dim objItems As System.Collections.Hashtable
        Dim strTickName As String
        Dim strAltName As String
        Dim strPackageLineType As String
        Dim strComboName As String
        Dim intQuantity As Integer
        Dim strResult As String
        Dim strCinId As String
        Dim strTickId As String
        Dim strSessId As String
        Dim strMode As String
        Dim strAltComboName As String
        Dim blnItemsExist As Boolean
        Dim blnTicketsExist As Boolean

        ' Used only in barcode mode and filled in dataset row order, unlike the hashtables.
        Dim objBarcodes As System.Collections.ArrayList
        Dim strBarcode As String

        Try

            ' Request(...) searches the query string, then form fields, cookies and server
            ' variables, so these values may arrive through any of them.
            strCinId = CType(visUtilities.Nz(Request("visCinId"), ""), String)
            strTickId = CType(visUtilities.Nz(Request("visTickId"), ""), String)
            strSessId = CType(visUtilities.Nz(Request("visSessId"), ""), String)
            ' Equals is an ordinal, case-sensitive comparison: empty selects the normal package
            ' branch, and barcode, loyalty and voucherentry select the others; any other value,
            ' such as Barcode, matches no branch and leaves the table empty.
            strMode = CType(visUtilities.Nz(Request("visMode"), ""), String)

            blnItemsExist = False
            ' These flags record whether the matching collection has been created, so it is built
            ' once on the first row of its type.
            blnTicketsExist = False

            ' Get the combo, including the corresponding ITEMS AND TICKET DETAILS
            If strMode.Equals("") Then

                'Get normal package details
                If strCinId = "" And strTickId = "" And strSessId = "" Then Exit Try

                ' The guard above exits only when all three ids are empty; if visSessId is empty
                ' while another id is present, the Integer conversion throws and the Catch logs
                ' it, leaving the table empty. strResult is read after the call as the service's
                ' status.
                ds = objDataServices.GetTicketPackageDetail(strCinId, CType(strSessId, Integer), strTickId, strResult)
                ' Or evaluates both sides; a missing dataset or any status other than exactly OK
                ' ends the request with False before a row is drawn, and the Finally block still
                ' runs.
                If ds Is Nothing Or strResult <> "OK" Then
                    Return False
                End If

                ' strComboName and strAltComboName are overwritten on each row, so the header uses
                ' the values from the last row. With no rows both hashtables stay Nothing and
                ' DisplayComboInfo skips the ticket and item sections.
                For Each dr In ds.Tables(0).Rows

                    strComboName = CType(dr("PPack_strPackageDesc"), String)

                    strPackageLineType = CType(dr("PPack_strType"), String)
                    ' The quantity is converted before the type test, so a non-numeric or DBNull
                    ' value throws even on a line that would be skipped, and the Catch logs it.
                    intQuantity = CType(dr("PPack_intQuantity"), Integer)
                    ' This value is passed to DisplayComboInfo as AltName and becomes the package
                    ' header text when the language is 2.
                    strAltComboName = CType(dr("Price_strTicket_Type_Description_2"), String)

                    If strPackageLineType = "I" Then

                        ' Define the ITEM NAME
                        strTickName = CType(dr("Item_strItemDescription"), String)
                        ' Both the default and the alternate description are read on every item
                        ' row, but only the one matching the language becomes the key.
                        strAltName = CType(dr("Item_strItemDescriptionAlt"), String)

                        ' Get a reference to the hashtable
                        If blnItemsExist = False Then
                            blnItemsExist = True
                            ' Created on the first item row so that Nothing, not an empty
                            ' hashtable, tells DisplayComboInfo there are no items to list.
                            objItems = New System.Collections.Hashtable
                        End If

                        ' Add it to the hashtable
                        If CType(mstrCurrentLang, Double) = 2 Then
                            ' Indexer assignment replaces rather than adds: two item rows with the
                            ' same name and quantities 1 then 3 leave one entry holding 3, not 4.
                            objItems(strAltName) = intQuantity
                        Else
                            objItems(strTickName) = intQuantity
                        End If

                    ElseIf strPackageLineType = "T" Then

                        ' Define the TICKET NAME
                        strTickName = CType(dr("Price_strDescription"), String)
                        ' Ticket names come from the Price columns rather than the Item columns,
                        ' with the same default and alternate pair.
                        strAltName = CType(dr("Price_strDescriptionAlt"), String)

                        ' Get a reference to the hashtable
                        If blnTicketsExist = False Then
                            blnTicketsExist = True
                            ' Created lazily for the same reason as the item hashtable, so a
                            ' package without ticket lines draws no ticket section.
                            objTickets = New System.Collections.Hashtable
                        End If

                        ' Add it to the hashtable
                        If CType(mstrCurrentLang, Double) = 2 Then
                            ' As with items, a repeated ticket name keeps only the last row's
                            ' quantity, and the language decides which name is the key.
                            objTickets(strAltName) = intQuantity
                        Else
                            objTickets(strTickName) = intQuantity
                        End If

                    End If

                Next

                ' Display the combo
                DisplayComboInfo(strComboName, strAltComboName, objTickets, objItems)

            ElseIf strMode.Equals("barcode") Then

                'Get barcoded package details
                If strCinId = "" And strTickId = "" Then Exit Try

                ' Barcode mode passes no session, so only two ids are guarded, and a single empty
                ' id is passed through as it is.
                ds = objDataServices.GetTicketBarcodes(strCinId, strTickId, strResult)
                ' The same status rule as the package branch: no dataset or a status other than OK
                ' returns False with nothing drawn.
                If ds Is Nothing Or strResult <> "OK" Then
                    Return False
                End If

                For Each dr In ds.Tables(0).Rows

                    ' The voucher name is taken per language from the row; since each row
                    ' overwrites it, the name shown is the last row's, and it stays Nothing if
                    ' there are no rows.
                    If CType(mstrCurrentLang, Double) = 2 Then
                        strComboName = CType(dr("Price_strTicket_Type_Description_2"), String)
                    Else
                        strComboName = CType(dr("Price_strTicket_Type_Description"), String)
                    End If

                    ' Define the Barcode 
                    strBarcode = CType(dr("TTypeBarcode_strBarcode"), String)

                    ' Get a reference to the list
                    If blnTicketsExist = False Then
                        blnTicketsExist = True
                        ' Created on the first row; with no rows the list stays Nothing, so
                        ' DisplayVoucherInfo draws the header, image and blurb but no barcode
                        ' block.
                        objBarcodes = New System.Collections.ArrayList
                    End If

                    ' Add it to the list
                    objBarcodes.Add(strBarcode)


                Next

                ' Display the combo
                DisplayVoucherInfo(strComboName, objBarcodes)
            ElseIf strMode.Equals("loyalty") Then
                ' This guard uses Or, unlike the other modes: the call is made when either id is
                ' present, while with both empty ds stays Nothing and the check below returns
                ' False. An empty visSessId alongside an id makes the Integer conversion throw
                ' into the Catch.
                If strCinId <> "" Or strTickId <> "" Then
                    ds = objDataServices.GetTicketTypeDetail(strCinId, CType(strSessId, Integer), strTickId, strResult)
                End If

                If ds Is Nothing Or strResult <> "OK" Then
                    Return False
                End If

                ' The rows are iterated without being read; only the OK status matters here, and
                ' DisplayLoyaltyInfo draws fixed resource text.
                For Each dr In ds.Tables(0).Rows
                Next
                DisplayLoyaltyInfo()
            ElseIf strMode.Equals("voucherentry") Then
                ' No ids or data call are needed; this branch renders resource text only, whatever
                ' the other request values are.
                DisplayVoucherEntryInfo()
            End If

        Catch ex As Exception
            ' Logs through ClientErrorMgr with code -1, the message, the class and method name and
            ' the database app id; the function then returns its default False, and any rows added
            ' before the exception stay in the table.
            Vista.Connect.WebClient.DataServices.ClientErrorMgr(-1, ex.Message.ToString, className & " - GetTicketInfo", visUtilities.GetDBAppId())
        Finally
            ' The Finally block runs after Return False, Exit Try and exceptions alike, so the
            ' dataset and the service are disposed on each of those exits.
            If Not (ds Is Nothing) Then
                ds.Dispose()
                ds = Nothing
            End If
            If Not (objDataServices Is Nothing) Then
                objDataServices.Dispose()
                objDataServices = Nothing
            End If
            ' The hashtables hold no unmanaged resources; setting the locals to Nothing only drops
            ' the references.
            If objTickets IsNot Nothing Then
                objTickets = Nothing
            End If
            If objItems IsNot Nothing Then
                objItems = Nothing
            End If
        End Try


    End Function

    ''' <summary>
    ''' Reads the title from the shared visCommon section rather than this page's section, with an
    ''' empty default; it relies on mstrCurrentLang already being set.
    ''' </summary>
    Private Sub InitLang()
        PageTitle.Text = visUtilities.ReadText("visCommon", mstrCurrentLang, "WebSiteTitle", "")
    End Sub

    ''' <summary>
    ''' Each setting is read inside its own Try, so a failure in one still leaves a usable default
    ''' in the other.
    ''' </summary>
    Private Sub InitClassLevelStrings()

        ' Get the application ID from the web.config
        Try
            ' If reading the setting throws, the Catch falls back to VistaWebClient.
            mstrConfigUtilAppID = CType(visUtilities.Nz(ConfigurationManager.AppSettings("WebClientAppID"), "VistaWebClient"), String)
        Catch ex As Exception
            mstrConfigUtilAppID = "VistaWebClient"
        End Try

        ' Grab the dual language setting. If it is Y, then grab the language from the query string.
        ' Otherwise the language is 1.
        Try
            ' Any setting value other than Y, including a missing one, fixes the language at 1,
            ' and the query string is then ignored.
            If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
                ' Grab the language from the request object, but default it to 1.
                mstrCurrentLang = Request.QueryString("visLang")
                ' And binds tighter than Or, so this reads as empty, or Nothing, or neither 1 nor
                ' 2. For example, visLang=3 or no visLang both become 1 while 2 is kept, which
                ' guarantees the later Double conversions succeed.
                If mstrCurrentLang = "" Or mstrCurrentLang Is Nothing Or mstrCurrentLang <> "1" And mstrCurrentLang <> "2" Then
                    mstrCurrentLang = "1"
                End If
            Else
                mstrCurrentLang = "1"
            End If
        Catch ex As Exception
            ' Any exception while reading the setting or the query string also leaves language 1.
            mstrCurrentLang = "1"
        End Try

    End Sub

    ''' <summary>
    ''' Builds a five-column layout: a row of five empty cells fixes the grid, then come the header,
    ''' an optional image, the blurb, the ticket section, the item section and a close link. Section
    ''' rows put the name in column 2 and the quantity in column 4, leaving columns 1, 3 and 5 empty
    ''' as spacing. When Tickets or Items is Nothing that section is skipped, but the spacer row
    ''' after it is still added.
    ''' </summary>
    Private Sub DisplayComboInfo(ByVal ComboName As String, ByVal AltName As String, ByVal Tickets As System.Collections.Hashtable, ByVal Items As System.Collections.Hashtable)

        Dim tblItemInfo As Table
        Dim rowItemInfo As TableRow
        Dim cellItemInfo As TableCell

        Dim strTicketName As String
        Dim strTicketQuantity As String

        Dim strCurrentImagePath As String
        Dim imgTicket As System.Web.UI.HtmlControls.HtmlImage

        Dim objPackageLink As System.Web.UI.HtmlControls.HtmlAnchor

        ' This is an alias, not a copy: rows added through tblItemInfo and through tblTicketInfo
        ' go into the same table.
        tblItemInfo = tblTicketInfo

        ' Instantiate a row
        rowItemInfo = New TableRow

        ' Put the 5 empty cells on the table
        cellItemInfo = New TableCell
        rowItemInfo.Cells.Add(cellItemInfo)
        cellItemInfo = New TableCell
        rowItemInfo.Cells.Add(cellItemInfo)
        cellItemInfo = New TableCell
        rowItemInfo.Cells.Add(cellItemInfo)
        cellItemInfo = New TableCell
        rowItemInfo.Cells.Add(cellItemInfo)
        cellItemInfo = New TableCell
        ' These five unspanned cells set the column count that every later ColumnSpan = 5 row
        ' spans.
        rowItemInfo.Cells.Add(cellItemInfo)

        ' Add the row to the table
        tblTicketInfo.Rows.Add(rowItemInfo)


        ' Add the package header
        rowItemInfo = New TableRow

        cellItemInfo = New TableCell
        cellItemInfo.ColumnSpan = 5
        cellItemInfo.CssClass = "PTicketHeader"

        ' Add the package title 
        If CType(mstrCurrentLang, Double) = 2 Then
            ' In language 2 the header shows the alternate name GetTicketInfo took from the last
            ' row; otherwise it shows ComboName.
            cellItemInfo.Text = AltName
        Else
            cellItemInfo.Text = ComboName
        End If
        rowItemInfo.Cells.Add(cellItemInfo)

        ' Add the row to the table
        tblItemInfo.Rows.Add(rowItemInfo)

        ' Add the image for the combo
        strCurrentImagePath = visUtilities.CheckVariableImagePath("Images/Packages/", ComboName, mstrCurrentLang)

        ' CheckVariableImagePath gets the default ComboName even in language 2, along with the
        ' language; an empty result means no image and skips both the image row and its spacer.
        If Not strCurrentImagePath = "" Then

            ' Instantiate a row
            rowItemInfo = New TableRow
            ' An empty CssClass renders the row with no class attribute.
            rowItemInfo.CssClass = ""

            imgTicket = New System.Web.UI.HtmlControls.HtmlImage
            imgTicket.Attributes.Add("Class", "ImageCombo")
            imgTicket.Src = strCurrentImagePath

            cellItemInfo = New TableCell
            cellItemInfo.ColumnSpan = 5
            cellItemInfo.Controls.Add(imgTicket)
            rowItemInfo.Cells.Add(cellItemInfo)
            tblItemInfo.Rows.Add(rowItemInfo)

            rowItemInfo = New TableRow
            ' The 5PxHeighDONOTCHANGE class marks the empty spacer rows that separate each section
            ' on this page.
            rowItemInfo.CssClass = "5PxHeighDONOTCHANGE"

            cellItemInfo = New TableCell
            cellItemInfo.ColumnSpan = 5
            rowItemInfo.Cells.Add(cellItemInfo)
            tblItemInfo.Rows.Add(rowItemInfo)

        End If

        ' Add the package blurb 
        rowItemInfo = New TableRow

        cellItemInfo = New TableCell
        cellItemInfo.CssClass = "PTicketBlurbText"
        cellItemInfo.ColumnSpan = 5
        ' The blurb is looked up under this page's section with the key lblComboBlurb and an empty
        ' default.
        cellItemInfo.Text = visUtilities.ReadText(className, mstrCurrentLang, "lblComboBlurb", "")
        rowItemInfo.Cells.Add(cellItemInfo)

        ' Add the row to the table
        tblItemInfo.Rows.Add(rowItemInfo)

        ' Add a blank row
        rowItemInfo = New TableRow
        rowItemInfo.CssClass = "5PxHeighDONOTCHANGE"

        cellItemInfo = New TableCell
        cellItemInfo.ColumnSpan = 5
        rowItemInfo.Cells.Add(cellItemInfo)

        ' Add the row to the table
        tblItemInfo.Rows.Add(rowItemInfo)

        ' *******************************************************************************
        ' *******************************************************************************
        ' 				START Add the tickets
        ' *******************************************************************************
        ' *******************************************************************************

        If Not Tickets Is Nothing Then

            ' Add the package name 
            rowItemInfo = New TableRow

            cellItemInfo = New TableCell
            cellItemInfo.ColumnSpan = 1
            rowItemInfo.Cells.Add(cellItemInfo)

            cellItemInfo = New TableCell
            cellItemInfo.CssClass = "PTicketSubHeader"
            cellItemInfo.ColumnSpan = 1
            ' The sub-header row mirrors the content rows: the name heading sits in column 2 and
            ' the quantity heading in column 4.
            cellItemInfo.Text = visUtilities.ReadText(className, mstrCurrentLang, "lblTicketSubHeader", "")
            rowItemInfo.Cells.Add(cellItemInfo)

            cellItemInfo = New TableCell
            cellItemInfo.ColumnSpan = 1
            rowItemInfo.Cells.Add(cellItemInfo)

            cellItemInfo = New TableCell
            cellItemInfo.CssClass = "PTicketSubHeader"
            cellItemInfo.ColumnSpan = 1
            cellItemInfo.Text = visUtilities.ReadText(className, mstrCurrentLang, "lblTicketQtySubHeader", "")
            rowItemInfo.Cells.Add(cellItemInfo)

            cellItemInfo = New TableCell
            cellItemInfo.ColumnSpan = 1
            rowItemInfo.Cells.Add(cellItemInfo)

            ' Add the row to the table
            tblItemInfo.Rows.Add(rowItemInfo)

            Dim hashItemEnum As IDictionaryEnumerator
            ' Hashtable enumeration follows hash buckets, not insertion order, so tickets may
            ' appear in a different order from the dataset rows.
            hashItemEnum = Tickets.GetEnumerator
            hashItemEnum.Reset()
            While hashItemEnum.MoveNext()

                ' Define the item name
                strTicketName = CType(hashItemEnum.Key, String)
                ' The boxed Integer quantity becomes text, for example 2 becomes "2".
                strTicketQuantity = CType(hashItemEnum.Value, String)

                ' Instantiate a row
                rowItemInfo = New TableRow

                ' Add the item detail to the object
                ' Add the package
                cellItemInfo = New TableCell
                cellItemInfo.ColumnSpan = 1
                rowItemInfo.Cells.Add(cellItemInfo)

                ' Add the package
                cellItemInfo = New TableCell
                cellItemInfo.CssClass = "PContentTicket"
                cellItemInfo.ColumnSpan = 1
                cellItemInfo.Text = strTicketName
                rowItemInfo.Cells.Add(cellItemInfo)

                cellItemInfo = New TableCell
                cellItemInfo.ColumnSpan = 1
                rowItemInfo.Cells.Add(cellItemInfo)

                ' Add the package
                cellItemInfo = New TableCell
                cellItemInfo.CssClass = "PContentTicket"
                cellItemInfo.ColumnSpan = 1
                cellItemInfo.Text = strTicketQuantity
                rowItemInfo.Cells.Add(cellItemInfo)

                cellItemInfo = New TableCell
                cellItemInfo.ColumnSpan = 1
                rowItemInfo.Cells.Add(cellItemInfo)

                ' Add the row to the table
                tblItemInfo.Rows.Add(rowItemInfo)

            End While

        End If

        ' *******************************************************************************
        ' *******************************************************************************
        ' 				FINISH Add the tickets
        ' *******************************************************************************
        ' *******************************************************************************

        ' Add a blank row
        rowItemInfo = New TableRow
        ' This spacer is added whether or not the ticket section ran, so the gap before the items
        ' is the same either way.
        rowItemInfo.CssClass = "5PxHeighDONOTCHANGE"

        cellItemInfo = New TableCell
        cellItemInfo.ColumnSpan = 5
        rowItemInfo.Cells.Add(cellItemInfo)

        ' Add the row to the table
        tblItemInfo.Rows.Add(rowItemInfo)

        ' *******************************************************************************
        ' *******************************************************************************
        ' 			START Add the ITEM DETAIL to the object
        ' *******************************************************************************
        ' *******************************************************************************

        If Not Items Is Nothing Then

            ' Add the package name 
            rowItemInfo = New TableRow

            cellItemInfo = New TableCell
            cellItemInfo.ColumnSpan = 1
            rowItemInfo.Cells.Add(cellItemInfo)

            cellItemInfo = New TableCell
            cellItemInfo.CssClass = "PItemSubHeader"
            cellItemInfo.ColumnSpan = 1
            ' Items use their own heading keys and the PItemSubHeader style, but their content
            ' rows reuse the PContentTicket style.
            cellItemInfo.Text = visUtilities.ReadText(className, mstrCurrentLang, "lblItemSubHeader", "")
            rowItemInfo.Cells.Add(cellItemInfo)

            cellItemInfo = New TableCell
            cellItemInfo.ColumnSpan = 1
            rowItemInfo.Cells.Add(cellItemInfo)

            cellItemInfo = New TableCell
            cellItemInfo.CssClass = "PItemSubHeader"
            cellItemInfo.ColumnSpan = 1
            cellItemInfo.Text = visUtilities.ReadText(className, mstrCurrentLang, "lblItemQtySubHeader", "")
            rowItemInfo.Cells.Add(cellItemInfo)

            cellItemInfo = New TableCell
            cellItemInfo.ColumnSpan = 1
            rowItemInfo.Cells.Add(cellItemInfo)

            ' Add the row to the table
            tblItemInfo.Rows.Add(rowItemInfo)

            Dim hashItemEnum As IDictionaryEnumerator
            ' The same unordered enumeration as the ticket section, so item order is not the row
            ' order either.
            hashItemEnum = Items.GetEnumerator
            hashItemEnum.Reset()
            While hashItemEnum.MoveNext()

                ' Define the item name
                strTicketName = CType(hashItemEnum.Key, String)
                strTicketQuantity = CType(hashItemEnum.Value, String)

                ' Instantiate a row
                rowItemInfo = New TableRow

                ' Add the item detail to the object
                ' Add the package
                cellItemInfo = New TableCell
                cellItemInfo.ColumnSpan = 1
                rowItemInfo.Cells.Add(cellItemInfo)

                ' Add the package
                cellItemInfo = New TableCell
                cellItemInfo.CssClass = "PContentTicket"
                cellItemInfo.ColumnSpan = 1
                cellItemInfo.Text = strTicketName
                rowItemInfo.Cells.Add(cellItemInfo)

                cellItemInfo = New TableCell
                cellItemInfo.ColumnSpan = 1
                rowItemInfo.Cells.Add(cellItemInfo)

                ' Add the package
                cellItemInfo = New TableCell
                cellItemInfo.CssClass = "PContentTicket"
                cellItemInfo.ColumnSpan = 1
                cellItemInfo.Text = strTicketQuantity
                rowItemInfo.Cells.Add(cellItemInfo)

                cellItemInfo = New TableCell
                cellItemInfo.ColumnSpan = 1
                rowItemInfo.Cells.Add(cellItemInfo)

                ' Add the row to the table
                tblItemInfo.Rows.Add(rowItemInfo)

            End While

            ' *************************************************************************
            ' *************************************************************************
            ' 			END Add the ITEM DETAIL to the object
            ' *************************************************************************
            ' *************************************************************************

        End If

        ' Add a blank row
        rowItemInfo = New TableRow
        ' The spacer after the item section is also unconditional, so the close link always sits
        ' one spacer below the last section.
        rowItemInfo.CssClass = "5PxHeighDONOTCHANGE"

        cellItemInfo = New TableCell
        cellItemInfo.ColumnSpan = 5
        rowItemInfo.Cells.Add(cellItemInfo)

        ' Add the row to the table
        tblItemInfo.Rows.Add(rowItemInfo)

        ' ***************************************************************************
        ' ***************************************************************************
        ' 		START Add link to close the window
        ' ***************************************************************************
        ' ***************************************************************************

        ' Instantiate a row
        rowItemInfo = New TableRow

        cellItemInfo = New TableCell
        cellItemInfo.ColumnSpan = 5
        objPackageLink = New System.Web.UI.HtmlControls.HtmlAnchor
        ' The link text comes from the lnkCloseWindow key, and the href runs window.close() in the
        ' browser instead of going to a server page.
        objPackageLink.InnerHtml = visUtilities.ReadText(className, mstrCurrentLang, "lnkCloseWindow", "")
        objPackageLink.Attributes.Add("Class", "StandardLink")
        objPackageLink.HRef = "javascript:window.close();"
        cellItemInfo.Controls.Add(objPackageLink)
        rowItemInfo.Cells.Add(cellItemInfo)

        ' Add the row to the table
        tblItemInfo.Rows.Add(rowItemInfo)

        ' ***************************************************************************
        ' ***************************************************************************
        ' 		END Add link to close the window
        ' ***************************************************************************
        ' ***************************************************************************

        tblItemInfo = Nothing

    End Sub

    ''' <summary>
    ''' Builds a three-column layout for barcode mode: a header with the voucher name, a voucher
    ''' image for the language, the blurb, then a nested table in the middle column holding a
    ''' barcode heading and one row per barcode, and finally a close link. Barcodes appear in
    ''' ArrayList order, which is the dataset row order.
    ''' </summary>
    Private Sub DisplayVoucherInfo(ByVal VoucherName As String, ByVal Barcodes As System.Collections.ArrayList)

        Dim tblVoucherInfo As Table
        Dim rowVoucherInfo As TableRow
        Dim cellVoucherInfo As TableCell
        Dim tblBarcodes As Table
        Dim barcode As String
        Dim rowDetailInfo As TableRow
        Dim cellDetailInfo As TableCell
        Dim objImage As System.Web.UI.HtmlControls.HtmlImage

        Dim objPackageLink As System.Web.UI.HtmlControls.HtmlAnchor
        Dim i As Integer

        ' An alias of tblTicketInfo; the layout is added to the same page table.
        tblVoucherInfo = tblTicketInfo

        ' Instantiate a row
        rowVoucherInfo = New TableRow

        ' Put the 3 empty cells on the table
        cellVoucherInfo = New TableCell
        rowVoucherInfo.Cells.Add(cellVoucherInfo)
        cellVoucherInfo = New TableCell
        rowVoucherInfo.Cells.Add(cellVoucherInfo)
        cellVoucherInfo = New TableCell
        ' Three empty cells set the grid to three columns, matching the ColumnSpan = 3 rows below.
        rowVoucherInfo.Cells.Add(cellVoucherInfo)

        ' Add the row to the table
        tblTicketInfo.Rows.Add(rowVoucherInfo)


        ' Add the voucher header
        rowVoucherInfo = New TableRow

        cellVoucherInfo = New TableCell
        cellVoucherInfo.ColumnSpan = 3
        cellVoucherInfo.CssClass = "PTicketHeader"

        ' Add the package title 
        cellVoucherInfo.Text = VoucherName
        ' VoucherName was already resolved for the language in GetTicketInfo, so no language test
        ' is needed here.
        rowVoucherInfo.Cells.Add(cellVoucherInfo)

        ' Add the row to the table
        tblVoucherInfo.Rows.Add(rowVoucherInfo)

        ' Add a blank row
        rowVoucherInfo = New TableRow
        rowVoucherInfo.CssClass = "5PxHeighDONOTCHANGE"

        cellVoucherInfo = New TableCell
        cellVoucherInfo.ColumnSpan = 3
        rowVoucherInfo.Cells.Add(cellVoucherInfo)

        ' Add the row to the table
        tblVoucherInfo.Rows.Add(rowVoucherInfo)


        rowVoucherInfo = New TableRow
        rowVoucherInfo.CssClass = ""


        ' Add the image for the voucher
        objImage = New System.Web.UI.HtmlControls.HtmlImage
        objImage.Attributes.Add("Class", "ImageVoucher")
        ' Language 2 takes the image under Images/Lang2; both paths are relative to the page.
        If CType(mstrCurrentLang, Double) = 2 Then
            objImage.Src = "Images/Lang2/Voucher.gif"
        Else
            objImage.Src = "Images/Voucher.gif"
        End If

        cellVoucherInfo = New TableCell
        cellVoucherInfo.ColumnSpan = 3
        cellVoucherInfo.Controls.Add(objImage)

        rowVoucherInfo.Cells.Add(cellVoucherInfo)
        tblVoucherInfo.Rows.Add(rowVoucherInfo)


        rowVoucherInfo = New TableRow
        rowVoucherInfo.CssClass = "5PxHeighDONOTCHANGE"

        cellVoucherInfo = New TableCell
        cellVoucherInfo.ColumnSpan = 3
        rowVoucherInfo.Cells.Add(cellVoucherInfo)
        tblVoucherInfo.Rows.Add(rowVoucherInfo)


        ' Add the package blurb 
        rowVoucherInfo = New TableRow

        cellVoucherInfo = New TableCell
        cellVoucherInfo.CssClass = "PTicketBlurbText"
        cellVoucherInfo.ColumnSpan = 3
        cellVoucherInfo.Text = visUtilities.ReadText(className, mstrCurrentLang, "lblVoucherBlurb", "")
        rowVoucherInfo.Cells.Add(cellVoucherInfo)

        ' Add the row to the table
        tblVoucherInfo.Rows.Add(rowVoucherInfo)

        ' Add a blank row
        rowVoucherInfo = New TableRow
        rowVoucherInfo.CssClass = "5PxHeighDONOTCHANGE"

        cellVoucherInfo = New TableCell
        cellVoucherInfo.ColumnSpan = 3
        rowVoucherInfo.Cells.Add(cellVoucherInfo)

        ' Add the row to the table
        tblVoucherInfo.Rows.Add(rowVoucherInfo)

        If Not Barcodes Is Nothing Then


            ' Add the package name 
            rowVoucherInfo = New TableRow

            cellVoucherInfo = New TableCell
            cellVoucherInfo.ColumnSpan = 1
            rowVoucherInfo.Cells.Add(cellVoucherInfo)

            cellVoucherInfo = New TableCell
            cellVoucherInfo.ColumnSpan = 1
            ' A nested table sits in the middle cell so the barcodes stack vertically inside the
            ' outer three-column grid.
            tblBarcodes = New Table

            rowDetailInfo = New TableRow
            cellDetailInfo = New TableCell
            rowDetailInfo.Cells.Add(cellDetailInfo)
            ' The first nested row holds one empty cell as a top spacer above the heading.
            tblBarcodes.Rows.Add(rowDetailInfo)

            rowDetailInfo = New TableRow
            cellDetailInfo = New TableCell
            cellDetailInfo.CssClass = "PTicketSubHeader"
            cellDetailInfo.ColumnSpan = 1
            cellDetailInfo.Text = visUtilities.ReadText(className, mstrCurrentLang, "lblBarcode", "")
            rowDetailInfo.Cells.Add(cellDetailInfo)
            tblBarcodes.Rows.Add(rowDetailInfo)
            ' GetTicketInfo creates the list only when adding to it, so it arrives either as
            ' Nothing or with at least one barcode, and this loop runs once per entry.
            For i = 0 To Barcodes.Count - 1
                barcode = CType(Barcodes(i), String)
                rowDetailInfo = New TableRow
                cellDetailInfo = New TableCell
                cellDetailInfo.CssClass = "PContentTicket"
                cellDetailInfo.ColumnSpan = 1
                cellDetailInfo.Text = barcode
                rowDetailInfo.Cells.Add(cellDetailInfo)
                tblBarcodes.Rows.Add(rowDetailInfo)
            Next
            cellVoucherInfo.Controls.Add(tblBarcodes)
            rowVoucherInfo.Cells.Add(cellVoucherInfo)

            cellVoucherInfo = New TableCell
            cellVoucherInfo.ColumnSpan = 1
            rowVoucherInfo.Cells.Add(cellVoucherInfo)

            ' Add the row to the table
            tblVoucherInfo.Rows.Add(rowVoucherInfo)

        End If

        ' Add a blank row
        rowVoucherInfo = New TableRow
        ' Two spacer rows come before the close link in this layout, and both are added even when
        ' there are no barcodes.
        rowVoucherInfo.CssClass = "5PxHeighDONOTCHANGE"

        cellVoucherInfo = New TableCell
        cellVoucherInfo.ColumnSpan = 3
        rowVoucherInfo.Cells.Add(cellVoucherInfo)

        ' Add the row to the table
        tblVoucherInfo.Rows.Add(rowVoucherInfo)
        ' Add a blank row
        rowVoucherInfo = New TableRow
        rowVoucherInfo.CssClass = "5PxHeighDONOTCHANGE"

        cellVoucherInfo = New TableCell
        cellVoucherInfo.ColumnSpan = 3
        rowVoucherInfo.Cells.Add(cellVoucherInfo)

        ' Add the row to the table
        tblVoucherInfo.Rows.Add(rowVoucherInfo)
        ' ***************************************************************************
        ' ***************************************************************************
        ' 		START Add link to close the window
        ' ***************************************************************************
        ' ***************************************************************************

        ' Instantiate a row
        rowVoucherInfo = New TableRow

        cellVoucherInfo = New TableCell
        cellVoucherInfo.ColumnSpan = 3
        objPackageLink = New System.Web.UI.HtmlControls.HtmlAnchor
        objPackageLink.InnerHtml = visUtilities.ReadText(className, mstrCurrentLang, "lnkCloseWindow", "")
        objPackageLink.Attributes.Add("Class", "StandardLink")
        objPackageLink.HRef = "javascript:window.close();"
        cellVoucherInfo.Controls.Add(objPackageLink)
        rowVoucherInfo.Cells.Add(cellVoucherInfo)

        ' Add the row to the table
        tblVoucherInfo.Rows.Add(rowVoucherInfo)

        ' ***************************************************************************
        ' ***************************************************************************
        ' 		END Add link to close the window
        ' ***************************************************************************
        ' ***************************************************************************

        tblVoucherInfo = Nothing

    End Sub

    ''' <summary>
    ''' Builds the loyalty layout on a five-column grid: a header row, the lblLoyaltyBlurb text,
    ''' three spacer rows and the close link. It takes no arguments, so the rows GetTicketInfo
    ''' fetched do not change what is shown.
    ''' </summary>
    Private Sub DisplayLoyaltyInfo()
        Dim tblLoyaltyInfo As Table
        Dim rowLoyaltyInfo As TableRow
        Dim cellLoyaltyInfo As TableCell
        Dim objPackageLink As System.Web.UI.HtmlControls.HtmlAnchor

        ' An alias of tblTicketInfo; all rows below land in the page's table.
        tblLoyaltyInfo = tblTicketInfo
        rowLoyaltyInfo = New TableRow
        cellLoyaltyInfo = New TableCell
        rowLoyaltyInfo.Cells.Add(cellLoyaltyInfo)
        cellLoyaltyInfo = New TableCell
        rowLoyaltyInfo.Cells.Add(cellLoyaltyInfo)
        cellLoyaltyInfo = New TableCell
        rowLoyaltyInfo.Cells.Add(cellLoyaltyInfo)
        cellLoyaltyInfo = New TableCell
        rowLoyaltyInfo.Cells.Add(cellLoyaltyInfo)
        cellLoyaltyInfo = New TableCell
        rowLoyaltyInfo.Cells.Add(cellLoyaltyInfo)
        ' Add the row to the table
        tblTicketInfo.Rows.Add(rowLoyaltyInfo)
        rowLoyaltyInfo = New TableRow
        cellLoyaltyInfo = New TableCell
        cellLoyaltyInfo.ColumnSpan = 5
        ' The header cell gets the header style but no Text, so it renders as an empty styled band
        ' above the blurb.
        cellLoyaltyInfo.CssClass = "PTicketHeader"
        rowLoyaltyInfo.Cells.Add(cellLoyaltyInfo)
        tblLoyaltyInfo.Rows.Add(rowLoyaltyInfo)

        rowLoyaltyInfo = New TableRow
        cellLoyaltyInfo = New TableCell
        cellLoyaltyInfo.CssClass = "PTicketBlurbText"
        cellLoyaltyInfo.ColumnSpan = 5
        ' The only localized text in this layout apart from the close link, read under this page's
        ' section.
        cellLoyaltyInfo.Text = visUtilities.ReadText(className, mstrCurrentLang, "lblLoyaltyBlurb", "")
        rowLoyaltyInfo.Cells.Add(cellLoyaltyInfo)
        tblLoyaltyInfo.Rows.Add(rowLoyaltyInfo)

        rowLoyaltyInfo = New TableRow
        rowLoyaltyInfo.CssClass = "5PxHeighDONOTCHANGE"
        cellLoyaltyInfo = New TableCell
        cellLoyaltyInfo.ColumnSpan = 5
        rowLoyaltyInfo.Cells.Add(cellLoyaltyInfo)
        tblLoyaltyInfo.Rows.Add(rowLoyaltyInfo)

        rowLoyaltyInfo = New TableRow
        rowLoyaltyInfo.CssClass = "5PxHeighDONOTCHANGE"
        cellLoyaltyInfo = New TableCell
        cellLoyaltyInfo.ColumnSpan = 5
        rowLoyaltyInfo.Cells.Add(cellLoyaltyInfo)
        tblLoyaltyInfo.Rows.Add(rowLoyaltyInfo)

        rowLoyaltyInfo = New TableRow
        rowLoyaltyInfo.CssClass = "5PxHeighDONOTCHANGE"
        cellLoyaltyInfo = New TableCell
        cellLoyaltyInfo.ColumnSpan = 5
        rowLoyaltyInfo.Cells.Add(cellLoyaltyInfo)
        tblLoyaltyInfo.Rows.Add(rowLoyaltyInfo)

        rowLoyaltyInfo = New TableRow
        cellLoyaltyInfo = New TableCell
        cellLoyaltyInfo.ColumnSpan = 5
        objPackageLink = New System.Web.UI.HtmlControls.HtmlAnchor
        ' The same close link as the other layouts, taking its text from lnkCloseWindow.
        objPackageLink.InnerHtml = visUtilities.ReadText(className, mstrCurrentLang, "lnkCloseWindow", "")
        objPackageLink.Attributes.Add("Class", "StandardLink")
        objPackageLink.HRef = "javascript:window.close();"
        cellLoyaltyInfo.Controls.Add(objPackageLink)
        rowLoyaltyInfo.Cells.Add(cellLoyaltyInfo)
        ' Add the row to the table
        tblLoyaltyInfo.Rows.Add(rowLoyaltyInfo)

        ' Clearing the local only drops the alias; the rows stay in tblTicketInfo and are rendered
        ' with the page.
        tblLoyaltyInfo = Nothing

    End Sub

    ''' <summary>
    ''' Builds the voucher-entry layout on a three-column grid: a title from lblVoucherEntryTitle,
    ''' the voucher image for the language, the lblVoucherEntryBlurb text, three spacer rows and the
    ''' close link. It reads only mstrCurrentLang and text resources.
    ''' </summary>
    Private Sub DisplayVoucherEntryInfo()

        Dim tblVoucherEntryInfo As Table
        Dim rowVoucherEntryInfo As TableRow
        Dim cellVoucherEntryInfo As TableCell
        Dim imgTicket As System.Web.UI.HtmlControls.HtmlImage

        Dim objPackageLink As System.Web.UI.HtmlControls.HtmlAnchor

        ' An alias of tblTicketInfo, like the other layouts.
        tblVoucherEntryInfo = tblTicketInfo

        ' Instantiate a row
        rowVoucherEntryInfo = New TableRow

        ' Put the 3 empty cells on the table
        cellVoucherEntryInfo = New TableCell
        rowVoucherEntryInfo.Cells.Add(cellVoucherEntryInfo)
        cellVoucherEntryInfo = New TableCell
        rowVoucherEntryInfo.Cells.Add(cellVoucherEntryInfo)
        cellVoucherEntryInfo = New TableCell
        rowVoucherEntryInfo.Cells.Add(cellVoucherEntryInfo)

        ' Add the row to the table
        tblTicketInfo.Rows.Add(rowVoucherEntryInfo)


        ' Add the voucher header
        rowVoucherEntryInfo = New TableRow

        cellVoucherEntryInfo = New TableCell
        cellVoucherEntryInfo.ColumnSpan = 3
        cellVoucherEntryInfo.CssClass = "PTicketHeader"

        ' Add the package title 
        cellVoucherEntryInfo.Text = visUtilities.ReadText(className, mstrCurrentLang, "lblVoucherEntryTitle", "")
        rowVoucherEntryInfo.Cells.Add(cellVoucherEntryInfo)

        ' Add the row to the table
        tblVoucherEntryInfo.Rows.Add(rowVoucherEntryInfo)

        ' Add a blank row
        rowVoucherEntryInfo = New TableRow
        rowVoucherEntryInfo.CssClass = "5PxHeighDONOTCHANGE"

        cellVoucherEntryInfo = New TableCell
        cellVoucherEntryInfo.ColumnSpan = 3
        rowVoucherEntryInfo.Cells.Add(cellVoucherEntryInfo)

        ' Add the row to the table
        tblVoucherEntryInfo.Rows.Add(rowVoucherEntryInfo)


        rowVoucherEntryInfo = New TableRow
        rowVoucherEntryInfo.CssClass = ""


        ' Add the image for the voucher
        imgTicket = New System.Web.UI.HtmlControls.HtmlImage
        imgTicket.Attributes.Add("Class", "ImageVoucher")
        ' The image is chosen the same way as in DisplayVoucherInfo, so both voucher layouts show
        ' the same picture for a given language.
        If CType(mstrCurrentLang, Double) = 2 Then
            imgTicket.Src = "Images/Lang2/Voucher.gif"
        Else
            imgTicket.Src = "Images/Voucher.gif"
        End If

        cellVoucherEntryInfo = New TableCell
        cellVoucherEntryInfo.ColumnSpan = 3
        cellVoucherEntryInfo.Controls.Add(imgTicket)

        rowVoucherEntryInfo.Cells.Add(cellVoucherEntryInfo)
        tblVoucherEntryInfo.Rows.Add(rowVoucherEntryInfo)


        rowVoucherEntryInfo = New TableRow
        rowVoucherEntryInfo.CssClass = "5PxHeighDONOTCHANGE"

        cellVoucherEntryInfo = New TableCell
        cellVoucherEntryInfo.ColumnSpan = 3
        rowVoucherEntryInfo.Cells.Add(cellVoucherEntryInfo)
        tblVoucherEntryInfo.Rows.Add(rowVoucherEntryInfo)


        ' Add the package blurb 
        rowVoucherEntryInfo = New TableRow

        cellVoucherEntryInfo = New TableCell
        cellVoucherEntryInfo.CssClass = "PTicketBlurbText"
        cellVoucherEntryInfo.ColumnSpan = 3
        cellVoucherEntryInfo.Text = visUtilities.ReadText(className, mstrCurrentLang, "lblVoucherEntryBlurb", "")
        rowVoucherEntryInfo.Cells.Add(cellVoucherEntryInfo)

        ' Add the row to the table
        tblVoucherEntryInfo.Rows.Add(rowVoucherEntryInfo)

        ' Add a blank row
        rowVoucherEntryInfo = New TableRow
        rowVoucherEntryInfo.CssClass = "5PxHeighDONOTCHANGE"

        cellVoucherEntryInfo = New TableCell
        cellVoucherEntryInfo.ColumnSpan = 3
        rowVoucherEntryInfo.Cells.Add(cellVoucherEntryInfo)

        ' Add the row to the table
        tblVoucherEntryInfo.Rows.Add(rowVoucherEntryInfo)


        ' Add a blank row
        rowVoucherEntryInfo = New TableRow
        rowVoucherEntryInfo.CssClass = "5PxHeighDONOTCHANGE"

        cellVoucherEntryInfo = New TableCell
        cellVoucherEntryInfo.ColumnSpan = 3
        rowVoucherEntryInfo.Cells.Add(cellVoucherEntryInfo)

        ' Add the row to the table
        tblVoucherEntryInfo.Rows.Add(rowVoucherEntryInfo)


        ' Add a blank row
        rowVoucherEntryInfo = New TableRow
        rowVoucherEntryInfo.CssClass = "5PxHeighDONOTCHANGE"

        cellVoucherEntryInfo = New TableCell
        cellVoucherEntryInfo.ColumnSpan = 3
        rowVoucherEntryInfo.Cells.Add(cellVoucherEntryInfo)

        ' Add the row to the table
        tblVoucherEntryInfo.Rows.Add(rowVoucherEntryInfo)

        ' ***************************************************************************
        ' ***************************************************************************
        ' 		START Add link to close the window
        ' ***************************************************************************
        ' ***************************************************************************

        ' Instantiate a row
        rowVoucherEntryInfo = New TableRow

        cellVoucherEntryInfo = New TableCell
        cellVoucherEntryInfo.ColumnSpan = 3
        objPackageLink = New System.Web.UI.HtmlControls.HtmlAnchor
        ' The close link closes the browser window through script, as in the other three layouts.
        objPackageLink.InnerHtml = visUtilities.ReadText(className, mstrCurrentLang, "lnkCloseWindow", "")
        objPackageLink.Attributes.Add("Class", "StandardLink")
        objPackageLink.HRef = "javascript:window.close();"
        cellVoucherEntryInfo.Controls.Add(objPackageLink)
        rowVoucherEntryInfo.Cells.Add(cellVoucherEntryInfo)

        ' Add the row to the table
        tblVoucherEntryInfo.Rows.Add(rowVoucherEntryInfo)

        ' ***************************************************************************
        ' ***************************************************************************
        ' 		END Add link to close the window
        ' ***************************************************************************
        ' ***************************************************************************

        tblVoucherEntryInfo = Nothing

    End Sub

End Class
