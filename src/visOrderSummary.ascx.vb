' Renders a user control that summarises a ticket order: one repeater row per session, each with a
' nested list of grouped ticket and concession lines, then the booking fee and grand totals in
' currency and loyalty points. Page_Load checks the Order set by the host page and binds the
' session repeater. During that binding, the footer of each nested item repeater adds its session
' subtotal to two running fields; HideBookingFee then adds the fee and CalculateTotal writes the
' results, so binding must come first. Per-session edit, concession and delete buttons are wired
' up while binding, and they carry cinema and session IDs as attributes that their click handlers
' read back. Sections of the page are hidden by registering startup scripts that set display none
' on element IDs in the markup.
Imports System
Imports System.Collections.Generic
Imports System.Configuration
Imports System.Data
Imports System.Linq
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Xml
Imports System.IO
Imports Ninject
Imports Vista.Connect.WebClient.Order
Imports Vista.Connect.Services

Partial Public Class visOrderSummary
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Serves as the resource section for every ReadText lookup and as the prefix of the location
    ''' passed to ClientErrorMgr, so changing it changes which texts are loaded.
    ''' </summary>
    Private CLASSNAME As String = "visOrderSummary"
    ''' <summary>
    ''' Language code kept as a string. Each language branch in this control tests only for "2",
    ''' which selects the alternate titles, descriptions and image folder; any other value gets the
    ''' default ones.
    ''' </summary>
    Private mstrCurrentLang As String = "1"
    ''' <summary>
    ''' Page_Load treats Nothing or an empty CinemaID as an error, and CancelOrder does nothing when
    ''' this is Nothing.
    ''' </summary>
    Private mobjOrder As Vista.Connect.WebClient.Order
    Private mblnShowTotals As Boolean = True
    Private mblnShowButtons As Boolean = True
    ''' <summary>
    ''' Read only by ibtnDelete_Click, to choose between rebinding in place and redirecting after a
    ''' deletion; defaults to PAYMENT.
    ''' </summary>
    Private mintPageMode As Integer = PageModeType.PAYMENT
    Private mblnAllowEdit As Boolean = True

    ''' <summary>
    ''' Running grand total in cents. Each nested item footer adds its session subtotal during
    ''' binding and HideBookingFee adds the booking fee; CalculateTotal only displays the result.
    ''' OnCartItemRemoved zeroes it before a rebind so sums are not counted twice.
    ''' </summary>
    Private mintSessionCostTotal As Integer = 0
    ''' <summary>
    ''' Running loyalty-points total, built the same way from the item footers and shown only when
    ''' it is above zero.
    ''' </summary>
    Private mdecSessionPointsTotal As Decimal = 0

    ''' <summary>
    ''' Resolved from the dependency container when the control is constructed; used only for the
    ''' row/seat separator in seat lists.
    ''' </summary>
    Private ReadOnly _configurationService As Vista.Connect.Services.IConfigurationService = Vista.Web.DependencyModule.Kernel.Get(Of IConfigurationService)()

    ''' <summary>
    ''' In ibtnDelete_Click only CONFIRMPAYMENT changes the flow; PAYMENT and CART both go on to the
    ''' empty-cart check and the rebind.
    ''' </summary>
    Public Enum PageModeType
        PAYMENT = 1
        CART = 2
        CONFIRMPAYMENT = 3
    End Enum

    ''' <summary>
    ''' CartChanged is raised after a ticket or concession edit has persisted the order, and
    ''' CartItemRemoved after a session deletion has been persisted.
    ''' </summary>
    Friend Delegate Sub ModifyCartHandler(ByVal sender As Object, ByVal e As EventArgs)
    Friend Delegate Sub RemoveFromCartHandler(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' occurs when the cart is changed
    ''' </summary>
    ''' <remarks></remarks>
    Friend Event CartChanged As ModifyCartHandler

    ''' <summary>
    ''' occurs when an item is removed from the cart
    ''' </summary>
    ''' <remarks></remarks>
    Friend Event CartItemRemoved As RemoveFromCartHandler

    ''' <summary>
    ''' order currently in progress
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Order() As Vista.Connect.WebClient.Order
        Get
            Return mobjOrder
        End Get
        Set(value As Vista.Connect.WebClient.Order)
            ' Must be assigned before Load, because Page_Load reads it at once; the same applies
            ' to the display flags below.
            mobjOrder = value
        End Set
    End Property

    ''' <summary>
    ''' CurrentLanguage
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CurrentLanguage() As String
        Get
            Return mstrCurrentLang
        End Get
        Set(value As String)
            mstrCurrentLang = value
        End Set
    End Property

    ''' <summary>
    ''' ShowTotals
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property ShowTotals() As Boolean
        Get
            Return mblnShowTotals
        End Get
        Set(value As Boolean)
            mblnShowTotals = value
        End Set
    End Property

    ''' <summary>
    ''' ShowButtons
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property ShowButtons() As Boolean
        Get
            Return mblnShowButtons
        End Get
        Set(value As Boolean)
            mblnShowButtons = value
        End Set
    End Property

    ''' <summary>
    ''' AllowEdit
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property AllowEdit() As Boolean
        Get
            Return mblnAllowEdit
        End Get
        Set(value As Boolean)
            mblnAllowEdit = value
        End Set
    End Property

    ''' <summary>
    ''' PageMode
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property PageMode() As String
        Get
            Return mintPageMode
        End Get
        Set(value As String)
            mintPageMode = value
        End Set
    End Property

    ''' <summary>
    ''' This prop helps identify the Booking Type currently used in the summary (mainly used for applying language specific to each Booking Type)
    ''' </summary>
    Public Property OrderBookingType() As Vista.Connect.WebClient.Order.BookingType
        Get
            Return _OrderBookingType
        End Get
        Set(value As Vista.Connect.WebClient.Order.BookingType)
            _OrderBookingType = value
        End Set
    End Property
    ''' <summary>
    ''' Unless the host sets it, this holds the enum value 0. InitLang maps Zero_Value and UnPaid to
    ''' their own booking-fee label keys and any other value to the default key.
    ''' </summary>
    Private _OrderBookingType As Vista.Connect.WebClient.Order.BookingType


    ''' <summary>
    ''' The order of steps matters: buttons and hide-scripts first, then validation, binding (which
    ''' fills the running totals), fee, totals, and finally texts.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Dim bHasError As Boolean
        Dim sbJavaScript As New StringBuilder()

        ' Every exit from the Try, including the two Exit Sub branches, passes through Finally,
        ' which is the one place where the error text and the hiding script are emitted.
        Try
            ''hide Totals and buttons when not required
            If Not ShowTotals Then
                ' Clearing Length lets the builder be reused. Each script is registered under its
                ' own key, because a type and key pair is registered only once.
                sbJavaScript.Length = 0
                sbJavaScript.Append("<script language='javascript'>")
                sbJavaScript.Append("document.getElementById('totals').style.display = 'none';")
                sbJavaScript.Append("</script>")

                Me.Parent.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "HideTotals", sbJavaScript.ToString())
            End If

            If Not ShowButtons Then
                sbJavaScript.Length = 0
                sbJavaScript.Append("<script language='javascript'>")
                sbJavaScript.Append("document.getElementById('cartlinks').style.display = 'none';")
                sbJavaScript.Append("</script>")

                Me.Parent.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "HideCartLinks", sbJavaScript.ToString())
            Else
                ' Button texts, images and client handlers are set only when the buttons are
                ' shown.
                InitButtons()
            End If

            ' A missing order or cinema only shows the error; the empty-sessions case below also
            ' cancels the order.
            If Order Is Nothing OrElse Order.CinemaID = "" Then
                bHasError = True
                Exit Sub
            End If

            If Order.Sessions.Count = 0 Then
                ' The result of CancelOrder is not used here; the error block is shown either way.
                CancelOrder()
                bHasError = True
                Exit Sub
            End If

            ' Must run before HideBookingFee and CalculateTotal, because the nested footer events
            ' raised by this binding are what fill mintSessionCostTotal and
            ' mdecSessionPointsTotal.
            LoadShowDetails()

            HideBookingFee()

            CalculateTotal()

            ' Runs last on the success path, and clears lblError there.
            InitLang()

        Catch ex As Exception
            Vista.Connect.WebClient.DataServices.ClientErrorMgr(-1, ex.Message.ToString(), CLASSNAME & "-Page_Load", visUtilities.GetDBAppId())
            bHasError = True

        Finally

            If bHasError Then
                lblError.Text = visUtilities.ReadText(CLASSNAME, mstrCurrentLang, "lblError", "")

                sbJavaScript.Length = 0
                sbJavaScript.Append("<script language='javascript'>")
                sbJavaScript.Append("document.getElementById('showSummary').style.display = 'none';")
                sbJavaScript.Append("document.getElementById('totals').style.display = 'none';")
                sbJavaScript.Append("</script>")

                ' Hides both the summary block and the totals block on the client, so only the
                ' error label remains visible.
                Me.Parent.Page.ClientScript.RegisterStartupScript(GetType(System.Web.UI.Page), "HideSummaryFields", sbJavaScript.ToString())
            End If

        End Try
    End Sub


    ''' <summary>
    ''' Picks the booking-fee label key from the booking type, e.g. UnPaid reads
    ''' "lblBookingFee_Unpaid", then loads the other header and total labels from the same resource
    ''' section.
    ''' </summary>
    Private Sub InitLang()
        Dim _BFeeText As String = "lblBookingFee"
        Select Case OrderBookingType
            Case Vista.Connect.WebClient.Order.BookingType.Zero_Value
                _BFeeText = "lblBookingFee_ZeroValue"
            Case Vista.Connect.WebClient.Order.BookingType.UnPaid
                _BFeeText = "lblBookingFee_Unpaid"
        End Select

        lblOrderHeader.Text = visUtilities.ReadText(CLASSNAME, CurrentLanguage, "lblOrderHeader", "")

        lblShows.Text = visUtilities.ReadText(CLASSNAME, CurrentLanguage, "lblShows", "")
        lblCinema.Text = visUtilities.ReadText(CLASSNAME, CurrentLanguage, "lblCinema", "")

        lblBookingFee.Text = visUtilities.ReadText(CLASSNAME, CurrentLanguage, _BFeeText, "")

        lblGrandTotal.Text = visUtilities.ReadText(CLASSNAME, CurrentLanguage, "lblGrandTotal", "")
        lblTotalTax.Text = visUtilities.ReadText(CLASSNAME, CurrentLanguage, "lblTotalTax", "")

        lblError.Text = ""
    End Sub


    ''' <summary>
    ''' Alternate texts come from resources, and language "2" takes its images from the Lang2
    ''' folder. Each onclick runs DisableFormImageButtons before the postback script, so the click
    ''' still posts back as the button itself.
    ''' </summary>
    Private Sub InitButtons()
        ibtnAddSession.AlternateText = visUtilities.ReadText(CLASSNAME, CurrentLanguage, "ibtnAddSession", "")
        ibtnCancel.AlternateText = visUtilities.ReadText(CLASSNAME, CurrentLanguage, "ibtnCancel", "")

        If CurrentLanguage = "2" Then
            ibtnAddSession.ImageUrl = "../images/Lang2/AddNewSession.gif"
            ibtnCancel.ImageUrl = "../images/Lang2/CancelCart.gif"
        Else
            ibtnAddSession.ImageUrl = "../images/AddNewSession.gif"
            ibtnCancel.ImageUrl = "../images/CancelCart.gif"
        End If

        ibtnAddSession.Attributes.Add("onclick", "DisableFormImageButtons();" & Me.Parent.Page.ClientScript.GetPostBackEventReference(ibtnAddSession, Nothing) & ";")
        ibtnCancel.Attributes.Add("onclick", "DisableFormImageButtons();" & Me.Parent.Page.ClientScript.GetPostBackEventReference(ibtnCancel, Nothing) & ";")
    End Sub


    ''' <summary>
    ''' DataBind raises rptShowtimeList_ItemDataBound once per session row, and each call builds and
    ''' binds that session's item list.
    ''' </summary>
    Private Sub LoadShowDetails()
        rptShowtimeList.DataSource = BuildShowDetailsDatatable()
        rptShowtimeList.DataBind()
    End Sub


    ''' <summary>
    ''' Either hides the fee row or adds the fee to the running total, never both. It must run once
    ''' after each zeroing of the total; otherwise the fee is missed or counted twice. Example: fee
    ''' 150 and a session subtotal of 3600 give 3750.
    ''' </summary>
    Private Sub HideBookingFee()
        'hide the bkg fee field if stored valued cinema redeeming points only (0-cost order)

        If Order.BFeeValueinCents = 0 Then
            Dim sbJS As New StringBuilder()
            sbJS.Append("<script language='javascript'>")
            sbJS.Append("document.getElementById('rowBkFee').style.display = 'none';")
            sbJS.Append("</script>")

            Me.Parent.Page.ClientScript.RegisterStartupScript(Me.Page.GetType(), "ShowHideBookingFee", sbJS.ToString())
        Else
            mintSessionCostTotal += Order.BFeeValueinCents
        End If

    End Sub


    ''' <summary>
    ''' Only formats values computed elsewhere. The points line fills the details_PointsCostFormat
    ''' template by replacing &lt;AMOUNT&gt; with the formatted points.
    ''' </summary>
    Private Sub CalculateTotal()
        txtBookingFeeDetails.Text = visUtilities.FormatCcy(Order.BFeeValueinCents)
        txtGrandTotalDetails.Text = visUtilities.FormatCcy(mintSessionCostTotal)

        If mdecSessionPointsTotal > 0 Then
            txtGrandTotalPointsDetails.Text = visUtilities.ReadText(CLASSNAME, CurrentLanguage, "details_PointsCostFormat", "").Replace("<AMOUNT>", visUtilities.FormatLtyPoints(mdecSessionPointsTotal))
        Else
            txtGrandTotalPointsDetails.Text = ""
        End If

    End Sub


    ''' <summary>
    ''' One row per session, in the order of Order.Sessions. The columns have no type, so values are
    ''' stored as strings. The cinema name is looked up from the first session only, while its label
    ''' is still empty.
    ''' </summary>
    Private Function BuildShowDetailsDatatable() As DataTable
        Dim dt As New DataTable
        Dim sCinOp As String

        dt.Columns.Add("SessionId")
        dt.Columns.Add("MovieName")
        dt.Columns.Add("MovieRating")
        dt.Columns.Add("Screen")
        dt.Columns.Add("CinOperator")
        dt.Columns.Add("SessionShowTime")

        For Each oSession As Vista.Connect.WebClient.Session In Order.Sessions
            If txtCinemaDetails.Text = "" Then
                txtCinemaDetails.Text = visUtilities.GetCinemaName(visUtilities.GetDBAppId(), CurrentLanguage, oSession.SessionId, Order.CinemaID, True)
            End If

            Dim Row As DataRow = dt.NewRow()

            Row("SessionId") = oSession.SessionId
            Row("Screen") = oSession.ScreenName
            Row("SessionShowTime") = oSession.SessionTime


            ' sCinOp is read straight after the call, so the column relies on GetCinemaOpName
            ' filling it. The column is empty when the setting is off, and ItemDataBound checks
            ' the same setting before using it.
            If (visConfigSettings.IncludeCinOperatorSite()) Then
                visUtilities.GetCinemaOpName(Order.CinemaID, oSession.SessionId, CurrentLanguage, sCinOp)
                Row("CinOperator") = sCinOp
            Else
                Row("CinOperator") = ""
            End If

            If CurrentLanguage = "2" Then
                Row("MovieName") = oSession.AltFilmTitle
                Row("MovieRating") = oSession.AltFilmClassification
            Else
                Row("MovieName") = oSession.FilmTitle
                Row("MovieRating") = oSession.FilmClassification
            End If

            dt.Rows.Add(Row)
        Next

        Return dt
    End Function


    ''' <summary>
    ''' Merges runs of adjacent tickets that share type, loyalty recognition ID, discount price and
    ''' discount flag into one row, prefixed by the count j. Example: tickets Adult, Adult, Child
    ''' give "2 Adult" at 2×price and "1 Child"; Adult, Child, Adult give three rows. Then one or
    ''' two rows are added for each concession of the session.
    ''' </summary>
    Private Function BuildSessionItemsDatatable(ByVal SessionId As String) As DataTable
        Dim dt As New DataTable
        Dim Row As DataRow
        Dim seat() As OrderedSeat
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim intItems As Integer = 0
        Dim sTicketType As String = ""
        Dim sLtyRegId As String = ""
        Dim sDesc As String = ""
        Dim intPrice As Integer = 0
        Dim decPoints As Decimal = 0
        Dim intDiscountPrice As Integer = 0
        Dim bApplyDiscount As Boolean = False
        Dim lstSeats As List(Of OrderedSeat) = New List(Of OrderedSeat)
        Dim sRowID As String
        Dim sSeatID As String
        Dim sSeat As String = ""
        Dim sep As String

        ' Placed between row ID and seat ID in the displayed seat list.
        sep = _configurationService.RowSeatSeparator

        dt.Columns.Add("ItemDescription")
        dt.Columns.Add("ItemPrice")
        dt.Columns.Add("ItemPoints")
        dt.Columns.Add("ItemMiscField")

        ' If the session is not found, no ticket rows are added, but its concessions are still
        ' listed below.
        Dim oSession As Vista.Connect.WebClient.Session = Order.Sessions.Session(SessionId)

        If Not oSession Is Nothing Then
            For Each oTicket As Vista.Connect.WebClient.Ticket In oSession.Tickets
                ' intItems counts the tickets seen, so only the first ticket opens the first group
                ' without writing a row.
                If intItems = 0 Then
                    j = 1
                    sTicketType = oTicket.TicketType
                    sLtyRegId = oTicket.LoyaltyRecognitionId
                    intDiscountPrice = oTicket.DiscountPrice
                    bApplyDiscount = oTicket.ApplyDiscount

                    If CurrentLanguage = "2" Then
                        sDesc = oTicket.AltDescription
                    Else
                        sDesc = oTicket.Description
                    End If

                    ' Per-ticket values. With a discount, the price is DiscountPrice and the
                    ' points are loyalty plus discount points; otherwise the price is the full
                    ' ticket price and the points are the loyalty points alone.
                    If oTicket.ApplyDiscount Then
                        intPrice = oTicket.DiscountPrice
                        decPoints = oTicket.LoyaltyPointsCost + oTicket.DiscountPointsCost
                    Else
                        intPrice = oTicket.TicketPriceinCents
                        decPoints = oTicket.LoyaltyPointsCost
                    End If

                    If oSession.AllocatedSeating Then
                        ' Set the seats List for the item
                        lstSeats = New List(Of OrderedSeat)

                        ' Entries are comma separated and split at the first '-': "F-12" gives row
                        ' "F" and seat "12", and "-12" gives an empty row and seat "12". Empty
                        ' entries, such as after a trailing comma, are skipped.
                        Dim seats() As String = oTicket.SeatDataWithSplit.Split(",")

                        For i = LBound(seats) To UBound(seats)
                            If seats(i) <> "" Then
                                ' the Row ID may or may not be present
                                sRowID = seats(i).Substring(0, seats(i).IndexOf("-"))
                                sSeatID = seats(i).Substring(seats(i).IndexOf("-") + 1)
                                lstSeats.Add(New OrderedSeat(sRowID, sSeatID))
                            End If
                        Next
                    End If
                ElseIf (oTicket.TicketType = sTicketType And oTicket.LoyaltyRecognitionId = sLtyRegId And oTicket.DiscountPrice = intDiscountPrice And oTicket.ApplyDiscount = bApplyDiscount) Then
                    ' A matching ticket only raises the count and adds its seats to the open
                    ' group's list, which is not reset here.
                    j = j + 1

                    If oSession.AllocatedSeating Then
                        Dim seats() As String = oTicket.SeatDataWithSplit.Split(",")

                        For i = LBound(seats) To UBound(seats)
                            If seats(i) <> "" Then
                                ' the Row ID may or may not be present
                                sRowID = seats(i).Substring(0, seats(i).IndexOf("-"))
                                sSeatID = seats(i).Substring(seats(i).IndexOf("-") + 1)
                                lstSeats.Add(New OrderedSeat(sRowID, sSeatID))
                            End If
                        Next
                    End If

                Else
                    ' A ticket that differs closes the open group: its row is written, then the
                    ' group restarts from this ticket with the same setup as the first ticket.
                    Row = dt.NewRow()

                    Try

                        If lstSeats.Count = 0 Then

                            sSeat = ""
                        Else

                            sSeat = ""
                            ' The Try means any failure while sorting or formatting seats gives an
                            ' empty seat list instead of losing the row.
                            seat = lstSeats.ToArray()
                            ' mismatch between Cart behaviour and Payment Page display: sort the Seats list
                            visUtilities.DoSort(seat, AddressOf visUtilities.CompareSeats)

                            For i = 0 To UBound(seat)
                                ' Each seat becomes row ID, separator, seat ID and a space, or the
                                ' row ID and a space when the seat ID is empty. With separator
                                ' "/", seats F-11 and F-12 give "F/11 F/12 " when CompareSeats
                                ' orders them that way.
                                sSeat = sSeat & seat(i).RowID & IIf(seat(i).SeatID = "", " ", sep & seat(i).SeatID & " ")
                            Next
                        End If

                    Catch ex As Exception
                        sSeat = ""
                    End Try

                    ' The quantity prefixes the description, and price and points are multiplied
                    ' by it: three tickets at 1200 give "3 Adult" and 3600.
                    Row("ItemDescription") = j & " " & sDesc
                    Row("ItemPrice") = j * intPrice
                    Row("ItemPoints") = j * decPoints
                    ' The label is always included; Trim drops the trailing space of the seat
                    ' list, and only the label remains when there are no seats, as with
                    ' unallocated seating.
                    Row("ItemMiscField") = (visUtilities.ReadText(CLASSNAME, CurrentLanguage, "lblTicketSeatsList", "") & " " & sSeat).Trim
                    dt.Rows.Add(Row)

                    j = 1
                    sTicketType = oTicket.TicketType
                    sLtyRegId = oTicket.LoyaltyRecognitionId
                    intDiscountPrice = oTicket.DiscountPrice
                    bApplyDiscount = oTicket.ApplyDiscount

                    If CurrentLanguage = "2" Then
                        sDesc = oTicket.AltDescription
                    Else
                        sDesc = oTicket.Description
                    End If

                    If oTicket.ApplyDiscount Then
                        intPrice = oTicket.DiscountPrice
                        decPoints = oTicket.LoyaltyPointsCost + oTicket.DiscountPointsCost
                    Else
                        intPrice = oTicket.TicketPriceinCents
                        decPoints = oTicket.LoyaltyPointsCost
                    End If

                    If oSession.AllocatedSeating Then
                        lstSeats = New List(Of OrderedSeat)

                        Dim seats() As String = oTicket.SeatDataWithSplit.Split(",")

                        For i = LBound(seats) To UBound(seats)
                            If seats(i) <> "" Then
                                ' the Row ID may or may not be present
                                sRowID = seats(i).Substring(0, seats(i).IndexOf("-"))
                                sSeatID = seats(i).Substring(seats(i).IndexOf("-") + 1)
                                lstSeats.Add(New OrderedSeat(sRowID, sSeatID))
                            End If
                        Next
                    End If

                End If

                intItems = intItems + 1
            Next

            ' Writes the last open group after the loop. This also runs for a session with no
            ' tickets, giving a row with quantity 0, price 0 and an empty description.
            Row = dt.NewRow()

            Try

                If lstSeats.Count = 0 Then

                    sSeat = ""
                Else

                    sSeat = ""
                    seat = lstSeats.ToArray()
                    ' mismatch between Cart behaviour and Payment Page display: sort the Seats list
                    visUtilities.DoSort(seat, AddressOf visUtilities.CompareSeats)

                    For i = 0 To UBound(seat)
                        sSeat = sSeat & seat(i).RowID & IIf(seat(i).SeatID = "", " ", sep & seat(i).SeatID & " ")
                    Next
                End If

            Catch ex As Exception
                sSeat = ""
            End Try
            Row("ItemDescription") = j & " " & sDesc
            Row("ItemPrice") = j * intPrice

            Row("ItemPoints") = j * decPoints
            Row("ItemMiscField") = (visUtilities.ReadText(CLASSNAME, CurrentLanguage, "lblTicketSeatsList", "") & " " & sSeat).Trim
            dt.Rows.Add(Row)
        End If

        ' Concessions are matched to this session by SessionID across the whole order.
        For Each oC As Vista.Connect.WebClient.Concession In Order.Concessions
            If oC.SessionID = SessionId Then
                ' Full-price units are the ordered quantity minus the discounted units when a
                ' discount applies. Example: quantity 5, DiscountQty 2 with ApplyDiscount gives "3
                ' …" at 3×OrderI_intPriceInCents, then a second row for the 2.
                If oC.OrderI_intQty - If(oC.ApplyDiscount, oC.DiscountQty, 0) > 0 Then
                    Row = dt.NewRow()
                    Dim iTempQty As Integer = oC.OrderI_intQty - If(oC.ApplyDiscount, oC.DiscountQty, 0)
                    If CurrentLanguage = "2" Then
                        Row("ItemDescription") = iTempQty & " " & oC.Item_strItemDescriptionAlt
                    Else
                        Row("ItemDescription") = iTempQty & " " & oC.Item_strItemDescription
                    End If
                    Row("ItemPrice") = iTempQty * oC.OrderI_intPriceInCents

                    ' Full-price concession units carry no points; only the discounted row below
                    ' does.
                    Row("ItemPoints") = 0
                    Row("ItemMiscField") = ""
                    dt.Rows.Add(Row)
                End If

                ' The discounted units get a row only when ApplyDiscount is set. Without
                ' ApplyDiscount, every unit is in the first row at OrderI_intPriceInCents.
                If oC.ApplyDiscount And oC.DiscountQty > 0 Then
                    Row = dt.NewRow()
                    Dim iTempQty As Integer = oC.DiscountQty
                    If CurrentLanguage = "2" Then
                        Row("ItemDescription") = iTempQty & " " & oC.Item_strItemDescriptionAlt
                    Else
                        Row("ItemDescription") = iTempQty & " " & oC.Item_strItemDescription
                    End If
                    Row("ItemPrice") = iTempQty * oC.DiscountPrice

                    Row("ItemPoints") = iTempQty * oC.DiscountPointsCost
                    Row("ItemMiscField") = ""
                    dt.Rows.Add(Row)
                End If
            End If
        Next

        Return dt
    End Function


    ' bind date to the nested repeater
    Private Sub rptShowtimeList_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptShowtimeList.ItemDataBound
        Dim dt As DataTable
        Dim htmlSessionRow As Control
        Dim rowView As DataRowView

        ' Header, footer and separator items are skipped, since only data items carry a
        ' DataRowView.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            rowView = DirectCast(e.Item.DataItem, DataRowView)
            htmlSessionRow = e.Item.FindControl("divCartSession")

            Dim lblMovie As Label = CType(e.Item.FindControl("lblMovie"), Label)
            ' Shows the title with its rating in brackets, e.g. "Title (M)", using the columns
            ' chosen by language in BuildShowDetailsDatatable.
            lblMovie.Text = rowView("MovieName") & " (" & rowView("MovieRating") & ")"

            Dim lblScreen As Label = CType(e.Item.FindControl("lblScreen"), Label)
            If (visConfigSettings.IncludeCinOperatorSite()) Then
                lblScreen.Text = rowView("CinOperator") & " - "
            End If
            lblScreen.Text &= rowView("Screen")

            Dim lblShowtime As Label = CType(e.Item.FindControl("lblShowtime"), Label)
            ' A showtime that does not parse as a date leaves the label empty.
            If IsDate(rowView("SessionShowTime")) Then
                lblShowtime.Text = visUtilities.GetDate(rowView("SessionShowTime"), CurrentLanguage, False) & " " & visUtilities.FormatTime(rowView("SessionShowTime"))
            End If

            Dim ibtnEdit As ImageButton = CType(e.Item.FindControl("ibtnModifyTickets"), ImageButton)
            Dim ibtnConc As ImageButton = CType(e.Item.FindControl("ibtnModifyConcs"), ImageButton)
            Dim ibtnDelete As ImageButton = CType(e.Item.FindControl("ibtnDelete"), ImageButton)

            ''clear these buttons out if in the middle of ordering (hide the buttons if coming from confirmation page)
            If Not visConfigSettings.EnableShoppingCart() Or Not AllowEdit Then
                ibtnEdit.Visible = False
                ibtnDelete.Visible = False
                ibtnConc.Visible = False
            Else
                ' The IDs are made unique per cinema and session so that rows do not clash. They
                ' come out the same on each request, which the postback needs to find the clicked
                ' button. The CinemaId and SessionId attributes are read back through
                ' sender.Attributes in the handlers.
                ibtnEdit.ID = "ibtnModifyTickets" & Order.CinemaID & "_" & rowView("SessionId")
                ibtnEdit.AlternateText = visUtilities.ReadText(CLASSNAME, CurrentLanguage, "lblCartModifyTickets", "")
                ibtnEdit.ToolTip = visUtilities.ReadText(CLASSNAME, CurrentLanguage, "lblCartModifyTickets", "")
                ibtnEdit.Attributes.Add("CinemaId", Order.CinemaID)
                ibtnEdit.Attributes.Add("SessionId", rowView("SessionId"))

                ibtnEdit.Attributes.Add("onclick", "DisableFormImageButtons();" & Me.Parent.Page.ClientScript.GetPostBackEventReference(ibtnEdit, Nothing) & ";")
                ' Handlers are attached here and not in the markup. Postback events are raised
                ' after Load, so they fire only because Page_Load rebinds on every request; when
                ' Page_Load skips binding, these clicks are not handled.
                AddHandler ibtnEdit.Click, AddressOf ibtnModifyTickets_Click

                If visConfigSettings.AllowConcessionSales() Then
                    ibtnConc.ID = "ibtnModifyConcs" & Order.CinemaID & "_" & rowView("SessionId")
                    ibtnConc.AlternateText = visUtilities.ReadText(CLASSNAME, CurrentLanguage, "lblCartModifyConcs", "")
                    ibtnConc.ToolTip = visUtilities.ReadText(CLASSNAME, CurrentLanguage, "lblCartModifyConcs", "")
                    ibtnConc.Attributes.Add("SessionId", rowView("SessionId"))

                    ibtnConc.Attributes.Add("onclick", "DisableFormImageButtons();" & Me.Parent.Page.ClientScript.GetPostBackEventReference(ibtnConc, Nothing) & ";")
                    AddHandler ibtnConc.Click, AddressOf ibtnModifyConcs_Click
                Else
                    ibtnConc.Visible = False
                End If

                ibtnDelete.ID = "ibtnDelete" & Order.CinemaID & "_" & rowView("SessionId")
                ibtnDelete.AlternateText = visUtilities.ReadText(CLASSNAME, CurrentLanguage, "lblCartDelete", "")
                ibtnDelete.ToolTip = visUtilities.ReadText(CLASSNAME, CurrentLanguage, "lblCartDelete", "")
                ibtnDelete.Attributes.Add("CinemaId", Order.CinemaID)
                ibtnDelete.Attributes.Add("SessionId", rowView("SessionId"))
                ibtnDelete.Attributes.Add("RowId", htmlSessionRow.ClientID)
                ' Delete also sets the client field txtOrderModified to 'Y' before posting back.
                ibtnDelete.Attributes.Add("onclick", "document.getElementById('txtOrderModified').value = 'Y';" & "DisableFormImageButtons();" & Me.Parent.Page.ClientScript.GetPostBackEventReference(ibtnDelete, Nothing) & ";")
                AddHandler ibtnDelete.Click, AddressOf ibtnDelete_Click

                ' Mono keeps looking controls up under the IDs they had at the first FindControl;
                ' adding a control to the item makes it look them up afresh, under the new IDs.
                e.Item.Controls.Add(New LiteralControl())
            End If

            Dim rptItemList As Repeater = CType(e.Item.FindControl("rptItemList"), Repeater)
            ' Attached before DataBind so that the nested item and footer events reach
            ' rptItemList_ItemDataBound.
            AddHandler rptItemList.ItemDataBound, AddressOf rptItemList_ItemDataBound

            dt = BuildSessionItemsDatatable(rowView("SessionId"))
            rptItemList.DataSource = dt
            rptItemList.DataBind()
        End If

    End Sub


    ' bind data to the nested repeater
    Private Sub rptItemList_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs)
        Dim rowView As DataRowView
        Dim txtItemDesc As Label
        Dim txtItemMisc As Label
        Dim txtItemPrice As Label
        Dim txtItemPoints As Label
        Dim intSubtotal As Integer
        Dim decSubTotalPoints As Decimal
        Dim dtItemDetails As DataTable
        Dim rptSessionItems As Repeater
        Dim cellItemSubtotal As Label
        Dim cellItemSubtotalDetails As Label
        Dim cellItemsPointSubtotal As Label

        ' Values were stored as strings in the table, so CInt and CDec convert them back before
        ' formatting.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            rowView = DirectCast(e.Item.DataItem, DataRowView)
            txtItemDesc = CType(e.Item.FindControl("txtItemDesc"), Label)
            txtItemDesc.Text = rowView("ItemDescription")

            txtItemPrice = CType(e.Item.FindControl("txtItemPrice"), Label)
            txtItemPrice.Text = visUtilities.FormatCcy(CInt(rowView("ItemPrice")))

            txtItemPoints = CType(e.Item.FindControl("txtItemPoints"), Label)
            If CDec(rowView("ItemPoints")) > 0 Then
                txtItemPoints.Text = visUtilities.ReadText(CLASSNAME, CurrentLanguage, "details_PointsCostFormat", "").Replace("<AMOUNT>", visUtilities.FormatLtyPoints(CDec(rowView("ItemPoints"))))
            Else
                txtItemPoints.Text = ""
            End If

            txtItemMisc = CType(e.Item.FindControl("txtItemMisc"), Label)
            txtItemMisc.Text = rowView("ItemMiscField")
        ElseIf e.Item.ItemType = ListItemType.Footer Then
            ' The footer sums every row of the table bound to this repeater, taken from its
            ' DataSource, which is still set during DataBind. Example: rows of 3600 and 1200 give
            ' a subtotal of 4800.
            intSubtotal = 0
            decSubTotalPoints = 0

            rptSessionItems = CType(sender, Repeater)
            dtItemDetails = rptSessionItems.DataSource

            For Each oRow As DataRow In dtItemDetails.Rows
                intSubtotal = intSubtotal + CInt(oRow("ItemPrice"))
                decSubTotalPoints = decSubTotalPoints + CDec(oRow("ItemPoints"))
            Next

            cellItemSubtotal = CType(e.Item.FindControl("lblItemSubtotal"), Label)
            cellItemSubtotal.Text = visUtilities.ReadText(CLASSNAME, CurrentLanguage, "lblItemSubtotal", "")
            cellItemSubtotalDetails = CType(e.Item.FindControl("txtItemSubtotalDetails"), Label)
            cellItemSubtotalDetails.Text = visUtilities.FormatCcy(intSubtotal)

            cellItemsPointSubtotal = CType(e.Item.FindControl("txtItemPointsSubtotalDetails"), Label)
            If decSubTotalPoints > 0 Then
                cellItemsPointSubtotal.Text = visUtilities.ReadText(CLASSNAME, CurrentLanguage, "details_PointsCostFormat", "").Replace("<AMOUNT>", visUtilities.FormatLtyPoints(decSubTotalPoints))
            Else
                cellItemsPointSubtotal.Text = ""
            End If

            ' This is how each session's subtotal reaches the grand total that CalculateTotal
            ' shows later.
            mintSessionCostTotal = mintSessionCostTotal + intSubtotal
            mdecSessionPointsTotal = mdecSessionPointsTotal + decSubTotalPoints
        End If
    End Sub


    ''' <summary>
    ''' Both redirects sit in Finally, so the Exit Sub on a failed persist still ends in the error
    ''' page and success ends in ticket selection. sender.Attributes is a late-bound call on an
    ''' Object.
    ''' </summary>
    Private Sub ibtnModifyTickets_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim bError As Boolean
        Dim sError As String

        Dim Url As String
        Try
            ' Marks the session being edited and persists the order before leaving, so the next
            ' page can load the same order.
            Order.CurrentSessionID = sender.Attributes("SessionId")

            If Not Order.PersistOrder(sError) Then
                bError = True
                Exit Sub
            End If

            'fire this event to refresh the cinemas and vouchers lists
            OnCartChange(Me, New EventArgs())

        Catch ex As Exception
            Vista.Connect.WebClient.DataServices.ClientErrorMgr(-1, ex.Message.ToString(), CLASSNAME & "-ibtnModifyTickets_Click", visUtilities.GetDBAppId())
            bError = True
        Finally
            If bError Then
                Url = "visError.aspx"
                If visConfigSettings.DualLanguageMode Then
                    Url &= "?visLang=" & CurrentLanguage
                End If

                Response.Redirect(Url)

            Else
                'modify tickets page
                Url = "visSelectTickets.aspx?cinemacode=" & sender.Attributes("CinemaId") & "&txtSessionId=" & sender.Attributes("SessionId")
                ' The language goes in with "&" because the URL already holds a query string.
                If visConfigSettings.DualLanguageMode Then
                    Url &= "&visLang=" & CurrentLanguage
                End If

                Response.Redirect(Url)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Same pattern as ibtnModifyTickets_Click, except that GetSelectConcessionsURL receives the
    ''' language and builds the target itself.
    ''' </summary>
    Private Sub ibtnModifyConcs_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim bError As Boolean
        Dim sError As String

        Try
            Order.CurrentSessionID = sender.Attributes("SessionId")

            If Not Order.PersistOrder(sError) Then
                bError = True
                Exit Sub
            End If

            'fire this event to refresh the cinemas and vouchers lists
            OnCartChange(Me, New EventArgs())

        Catch ex As Exception
            Vista.Connect.WebClient.DataServices.ClientErrorMgr(-1, ex.Message.ToString(), CLASSNAME & "-ibtnModifyConcs_Click", visUtilities.GetDBAppId())
            bError = True
        Finally
            If bError Then
                Dim url As String = "visError.aspx"
                If visConfigSettings.DualLanguageMode Then
                    url &= "?visLang=" & CurrentLanguage
                End If

                Response.Redirect(url)

            Else
                Dim url As String = visUtilities.GetSelectConcessionsURL(CurrentLanguage)

                Response.Redirect(url)
            End If

        End Try

    End Sub


    ''' <summary>
    ''' bError leads to the error page, and bExit leads to a redirect that depends on mintPageMode.
    ''' When neither is set, the control rebinds in place and the page renders with the updated
    ''' order.
    ''' </summary>
    Private Sub ibtnDelete_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim bError As Boolean
        Dim sError As String
        Dim bExit As Boolean
        Dim I As Integer
        Dim dtShowDetails As DataTable
        Dim oSession As Vista.Connect.WebClient.Session

        Try
            'get the session object from the order by sesion id
            oSession = Order.Sessions.Session(sender.Attributes("SessionId"))
            If Not oSession Is Nothing Then
                ' Removing the only session cancels the whole order instead of a single session.
                If (Order.Sessions.Count = 1) Then
                    CancelOrder()
                Else
                    ' Only the PersistOrder result below decides whether the error page is shown.
                    Order.CancelSession(sender.Attributes("SessionId"), False, sError)

                    ' Walks backwards so that RemoveAt does not shift items not yet visited; this
                    ' drops every concession tied to the deleted session.
                    For I = (Order.Concessions.Count - 1) To 0 Step -1
                        Dim conc As Vista.Connect.WebClient.Concession = Order.Concessions(I)

                        If (conc.SessionID = sender.Attributes("SessionId")) Then
                            Order.Concessions.RemoveAt(I)
                        End If
                    Next

                    ' fire this event to refresh the cinemas and vouchers lists
                    If Not Order.PersistOrder(sError) Then
                        bError = True
                        Exit Sub
                    Else
                        ' OnCartItemRemoved zeroes the running totals before the rebind below.
                        ' Example: sessions of 2400 and 1200 with fee 150 show 3750; after
                        ' deleting the first, the rebind gives 1200 + 150 = 1350, not 3750 + 1350.
                        OnCartItemRemoved(Me, New EventArgs())
                        ' special treatment for page mode ConfirmPayment
                        Select Case mintPageMode
                            Case PageModeType.PAYMENT
                            Case PageModeType.CONFIRMPAYMENT
                                bExit = True
                                Exit Sub
                        End Select
                    End If
                End If

                ' reset the cart if nothing left
                If Order.Sessions.Count < 1 Then
                    bExit = True
                Else
                    ' load the session item list from the modified order
                    dtShowDetails = BuildShowDetailsDatatable()
                    rptShowtimeList.DataSource = dtShowDetails
                    rptShowtimeList.DataBind()

                    ' check and hide the bkg fee if stored valued cinema redeeming points only (0-cost order)
                    HideBookingFee()

                    ' finally redo the grand total with the adjustment
                    CalculateTotal()
                End If
            End If

        Catch ex As Exception
            Vista.Connect.WebClient.DataServices.ClientErrorMgr(-1, ex.Message.ToString(), CLASSNAME & "-ibtnDelete_Click", visUtilities.GetDBAppId())
            bError = True
        Finally
            If bError Then
                Dim url As String = "visError.aspx"
                If visConfigSettings.DualLanguageMode Then
                    url &= "?visLang=" & CurrentLanguage
                End If

                Response.Redirect(url)
            ElseIf bExit Then
                ' this handler can be called in 2 different modes: 
                ' 1) from within the Cart page view
                ' 2) from a 2nd instance of this user control, displayed in ConfirmPayment view
                If mintPageMode = PageModeType.CONFIRMPAYMENT Then
                    Response.Redirect(visUtilities.GetOrderSummaryURL(mstrCurrentLang, visUtilities.CartMessage.CART_ORDER_MODIFIED_RECONFIRM))
                Else
                    Dim url As String = ConfigurationManager.AppSettings("SessionsURL")
                    If visConfigSettings.DualLanguageMode Then
                        ' Appends the language as an extra parameter when the configured URL
                        ' already has a query string, and as the first one otherwise.
                        If url.IndexOf("?") > 0 Then
                            url &= "&visLang=" & CurrentLanguage
                        Else
                            url &= "?visLang=" & CurrentLanguage
                        End If
                    End If

                    Response.Redirect(url)
                End If
            End If
        End Try
    End Sub


    Private Sub OnCartChange(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent CartChanged(sender, e)
    End Sub


    ''' <summary>
    ''' Host handlers of CartItemRemoved run after the totals have been reset.
    ''' </summary>
    Private Sub OnCartItemRemoved(ByVal sender As Object, ByVal e As EventArgs)
        mintSessionCostTotal = 0
        mdecSessionPointsTotal = 0

        RaiseEvent CartItemRemoved(sender, e)
    End Sub


    ''' <summary>
    ''' Returns False only when cancelling fails and moving the order for later cancellation also
    ''' fails, or when an exception occurs; with no order it returns True. Each failure is logged
    ''' through ClientErrorMgr.
    ''' </summary>
    Private Function CancelOrder() As Boolean
        Dim bError As Boolean
        Dim bResult As Boolean
        Dim sErr As String

        Try
            If Not mobjOrder Is Nothing Then
                If Not mobjOrder.Cancel(sErr) Then
                    ' if there was an error cancelling the order at cinema then
                    ' delete the order and move the Order XML means the volume will still be maintained
                    ' On cinema being back online the Movex file will be popped and the order cancel posted
                    Vista.Connect.WebClient.DataServices.ClientErrorMgr(-1, "Could not cancel the order at the cinema, so moving to ActiveTrans for cleanup when cinema is back online", CLASSNAME & " - CancelOrder", visUtilities.GetDBAppId())
                    If Not mobjOrder.MoveOrderForCancelling(sErr) Then
                        Vista.Connect.WebClient.DataServices.ClientErrorMgr(-1, "There was not only a problem cancelling your order (cinema may be unreachable) but there was also a problem moving your order for cancelling later on and deleting it. Technical personnel will be needed before this user can carry on with sales.", CLASSNAME & " - CancelOrder", visUtilities.GetDBAppId())
                        bError = True
                    End If
                End If
            End If
        Catch ex As Exception
            bError = True
            Vista.Connect.WebClient.DataServices.ClientErrorMgr(-1, ex.Message.ToString(), CLASSNAME & " - CancelOrder", visUtilities.GetDBAppId())
        Finally
            If bError Then
                bResult = False
            Else
                bResult = True
            End If
        End Try

        Return bResult

    End Function


    Private Sub ibtnAddSession_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibtnAddSession.Click
        ' Reads the DualLanguageMode app setting directly and always adds the language with "?".
        If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
            Response.Redirect(ConfigurationManager.AppSettings("CartNewSessionURL") & "?visLang=" & mstrCurrentLang)
        Else
            Response.Redirect(ConfigurationManager.AppSettings("CartNewSessionURL"))
        End If
    End Sub


    Private Sub ibtnCancel_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibtnCancel.Click
        ' Cancels the order, then returns to the sessions listing whatever the result of the
        ' cancel.
        CancelOrder()

        If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
            Response.Redirect(ConfigurationManager.AppSettings("SessionsURL") & "?visLang=" & mstrCurrentLang)
        Else
            Response.Redirect(ConfigurationManager.AppSettings("SessionsURL"))
        End If
    End Sub


End Class
