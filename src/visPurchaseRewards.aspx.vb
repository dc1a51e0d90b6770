' Lets a loyalty member pay for tickets and concessions in the current order with points, then go
' on to seat selection or payment, or drop the session. On every request, Init fixes the language.
' Load then fetches the order, fills text, images, links and button visibility, and binds one
' repeater row per ticket and per concession unit. It also writes a script block holding the row
' data as JSON, the points balance, the order total, the points used and the amount saved. A
' request carrying "op" skips all of this and gets back only a JSON array of formatted labels. On
' Next or Select Seats, the list of rows posted in txtRedeemedItemList is turned into ticket
' ApplyDiscount flags and concession DiscountQty counts, checked against the member's points and
' persisted. The "T-"/"C-" ids from GetOrderItemJsonId tie together the repeater rows, the emitted
' JSON and the posted list.
Imports System.Collections.Generic
Imports System.Configuration
Imports System.Text

Imports Ninject
Imports Vista.Connect.WebClient
Imports Vista.Connect.Configuration
Imports Vista.Web

Imports InternetTicketing.Domain.Models.PaymentMethods
Imports Vista.Loyalty.Interpreter
Imports InternetTicketing.Domain.Services
Imports System.Web.Script.Serialization
Imports System.Web.Services

Partial Public Class visPurchaseRewards
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page method callable from script, and also reached through DoAjaxPageMethod; it turns raw
    ''' numbers into display strings with the site's currency and points formats, so the browser
    ''' never formats them itself.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function GetFormattedOrderLabels(OrderTotalInCents As Int64, PointsAvailable As Decimal, TotalAmountSaved As Int64, PointsUsed As Decimal) As String
        ' Upper bound 3 gives four slots. Their order is total, points available, amount saved,
        ' points used, and any caller must read the JSON array in that order.
        Dim OrderLabelValues(3) As String

        OrderLabelValues(0) = visUtilities.FormatCcy(OrderTotalInCents)
        OrderLabelValues(1) = visUtilities.FormatLtyPoints(PointsAvailable)
        OrderLabelValues(2) = visUtilities.FormatCcy(TotalAmountSaved)
        OrderLabelValues(3) = visUtilities.FormatLtyPoints(PointsUsed)

        ' Convert the object into a JSON string and return it
        Dim Seralizer As New JavaScriptSerializer
        ' The result is a JSON array of four strings, for example
        ' ["<total>","<points>","<saved>","<used>"], written straight into the response by the
        ' caller.
        Return Seralizer.Serialize(OrderLabelValues)
    End Function

    ''' <summary>
    ''' Serves the posted-form form of GetFormattedOrderLabels for requests whose "op" value is set.
    ''' It always ends the response, so no page markup follows the JSON.
    ''' </summary>
    Private Sub DoAjaxPageMethod()
        Dim op As String
        Dim OrderTotal, TotalAmountSaved As Int64
        Dim PointsAvailable, PointsUsed As Decimal

        ' Request("op") looks in the query string, form, cookies and server variables, so "op" may
        ' come from either the URL or the posted body.
        op = Request("op")

        If op = "GetFormattedOrderLabels" Then
            ' A field that is missing, empty or non-numeric leaves its variable at 0. A request
            ' with no fields therefore gets labels for a zero total, zero points and zero savings
            ' rather than an error.
            If Not String.IsNullOrEmpty(Request.Form("OrderTotalInCents")) AndAlso IsNumeric(Request.Form("OrderTotalInCents")) Then
                OrderTotal = CLng(Request.Form("OrderTotalInCents"))
            End If

            If Not String.IsNullOrEmpty(Request.Form("PointsAvailable")) AndAlso IsNumeric(Request.Form("PointsAvailable")) Then
                PointsAvailable = CDec(Request.Form("PointsAvailable"))
            End If

            If Not String.IsNullOrEmpty(Request.Form("TotalAmountSaved")) AndAlso IsNumeric(Request.Form("TotalAmountSaved")) Then
                TotalAmountSaved = CLng(Request.Form("TotalAmountSaved"))
            End If

            If Not String.IsNullOrEmpty(Request.Form("PointsUsed")) AndAlso IsNumeric(Request.Form("PointsUsed")) Then
                PointsUsed = CDec(Request.Form("PointsUsed"))
            End If

            ' Only the operation name "GetFormattedOrderLabels" produces output; any other
            ' non-empty op gets an empty body because Response.End below still runs.
            Response.Write(GetFormattedOrderLabels(OrderTotal, PointsAvailable, TotalAmountSaved, PointsUsed))
        End If

        ' Don't send any HTML to the client, they are using this page as a webservice.
        Response.End()
    End Sub

    ''' <summary>
    ''' Runs before Load, so mstrCurrentLang is set before any text, image path or repeater row that
    ''' depends on it is built.
    ''' </summary>
    Private Sub visPurchaseRewards_Init(sender As Object, e As EventArgs) Handles Me.Init
        LoadRequestVariables()
    End Sub

    ''' <summary>
    ''' Runs on first display and on every postback, because there is no IsPostBack check. This
    ''' means the order is reloaded and the repeater rebound before any button Click handler runs.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ex As Exception

        ' A non-empty "op" marks a script call; DoAjaxPageMethod ends the response, and the Exit
        ' Sub keeps the normal page build from running.
        If Not String.IsNullOrEmpty(Request("op")) Then
            DoAjaxPageMethod()
            Exit Sub
        End If

        Try
            ' Must come first: SetText, SetControlVisibility and LoadPayWithPointsItems all read
            ' m_objOrder. Its False result is not checked, so a missing order surfaces as an
            ' exception in the later steps.
            GetOrder()

            SetText()

            'Images
            SetImagePathsForCurrentLang()

            'links
            SetLinks()

            'Control Visibility
            SetControlVisibility()

            ' Runs last because it binds the repeater and emits the script block, which both use
            ' the order and the loaded language.
            LoadPayWithPointsItems()

        Catch ex

            ' Any failure while building the page sends the user to the error page in the current
            ' language instead of rendering a partial page.
            RedirectToErrorPage()
        End Try
    End Sub

    ''' <summary>
    ''' Fills one repeater row for a ticket or a single concession unit. It tags the row with its
    ''' JSON id and a running RowId, sets language-specific button images and decides whether the
    ''' row shows as redeemed.
    ''' </summary>
    Private Sub rptPayWithPoints_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptPayWithPoints.ItemDataBound
        Dim ctrl As System.Web.UI.Control
        Dim btn As System.Web.UI.WebControls.ImageButton
        Dim lbl As System.Web.UI.WebControls.Label
        Dim dataId, itemDesc As String
        Dim CurQty As Integer
        Dim ticketPrice As Integer
        Dim discPointsCost As Decimal
        Dim row As System.Web.UI.HtmlControls.HtmlTableRow
        Dim ButtonsDisplayed As Boolean

        ' Same id format as AddJavaScriptDataToPage and the posted redemption list, so a row, its
        ' JSON entry and its posted entry can be matched.
        dataId = GetOrderItemJsonId(e.Item.DataItem)

        If TypeOf e.Item.DataItem Is Ticket = True Then
            With CType(e.Item.DataItem, Ticket)
                ' Language "2" uses the alternate description only when one is set; otherwise it
                ' falls back to the main description.
                If mstrCurrentLang = "2" AndAlso Not String.IsNullOrEmpty(.AltDescription) Then
                    itemDesc = .AltDescription
                Else
                    itemDesc = .Description
                End If

                ticketPrice = .TicketPriceinCents
                discPointsCost = .DiscountPointsCost
                ' A ticket row is shown as redeemed exactly when the ticket already carries
                ' ApplyDiscount.
                ButtonsDisplayed = .ApplyDiscount
            End With
        ElseIf TypeOf e.Item.DataItem Is Concession = True Then
            With CType(e.Item.DataItem, Concession)
                If mstrCurrentLang = "2" AndAlso Not String.IsNullOrEmpty(.Item_strItemDescriptionAlt) Then
                    itemDesc = .Item_strItemDescriptionAlt
                Else
                    itemDesc = .Item_strItemDescription
                End If

                ticketPrice = .OrderI_intPriceInCents
                discPointsCost = .DiscountPointsCost

                Dim redeemedItemRow As System.Web.UI.HtmlControls.HtmlTableRow

                ' Counts rows already in the repeater's Items collection that carry this
                ' concession's id. The current row's own attribute is added only further down, so
                ' it is not part of the count.
                For Each rptRow As System.Web.UI.WebControls.RepeaterItem In rptPayWithPoints.Items
                    redeemedItemRow = TryCast(rptRow.FindControl("trRedeemableItem"), System.Web.UI.HtmlControls.HtmlTableRow)

                    If redeemedItemRow IsNot Nothing Then
                        If redeemedItemRow.Attributes("jsondataid") = dataId Then
                            CurQty += 1
                        End If
                    End If
                Next

                ' The first DiscountQty rows of a concession show as redeemed. For example, with
                ' quantity 3 and DiscountQty 2, CurQty is 0, 1 and 2 for the three rows, giving
                ' True, True and False.
                ButtonsDisplayed = CurQty < .DiscountQty
            End With
        Else
            ' Data items that are neither Ticket nor Concession get no row settings.
            Exit Sub
        End If

        ctrl = e.Item.FindControl("trRedeemableItem")
        row = TryCast(ctrl, System.Web.UI.HtmlControls.HtmlTableRow)

        If row IsNot Nothing Then
            ' Add the JSON Data ID
            row.Attributes.Add("jsondataid", GetOrderItemJsonId(e.Item.DataItem))
            ' RowId numbers rows 0, 1, 2 … in binding order for this request only, because
            ' m_intCurrentItemIndex starts at 0 on each new page instance.
            row.Attributes.Add("RowId", CStr(m_intCurrentItemIndex))
            m_intCurrentItemIndex += 1
        End If

        ctrl = e.Item.FindControl("ibtnUndo")
        btn = TryCast(ctrl, System.Web.UI.WebControls.ImageButton)

        If btn IsNot Nothing Then
            ' Language "2" takes images from the Images/Lang2 folder; every other language uses
            ' the default Images folder.
            If mstrCurrentLang = "2" Then
                btn.ImageUrl = "Images/Lang2/undo-mini.gif"
            Else
                btn.ImageUrl = "Images/undo-mini.gif"
            End If
        End If

        ctrl = e.Item.FindControl("ibtnRedeem")
        btn = TryCast(ctrl, System.Web.UI.WebControls.ImageButton)

        If btn IsNot Nothing Then
            If mstrCurrentLang = "2" Then
                btn.ImageUrl = "Images/Lang2/redeem-mini.gif"
            Else
                btn.ImageUrl = "Images/redeem-mini.gif"
            End If
        End If

        ctrl = e.Item.FindControl("lblItemDesc")
        lbl = TryCast(ctrl, System.Web.UI.WebControls.Label)

        If lbl IsNot Nothing Then
            lbl.Text = itemDesc
        End If

        ctrl = e.Item.FindControl("lblItemPrice")
        lbl = TryCast(ctrl, System.Web.UI.WebControls.Label)

        If lbl IsNot Nothing Then
            lbl.Text = visUtilities.FormatCcy(ticketPrice)
        End If

        ctrl = e.Item.FindControl("lblPointsRequired")
        lbl = TryCast(ctrl, System.Web.UI.WebControls.Label)

        If lbl IsNot Nothing Then
            ' When ButtonsDisplayed is True (the row counts as redeemed), the points appear under
            ' Points Used and Points Required shows "-"; otherwise it is the other way round.
            If ButtonsDisplayed Then
                lbl.Text = "-"
            Else
                lbl.Text = visUtilities.FormatLtyPoints(discPointsCost)
            End If
        End If

        ctrl = e.Item.FindControl("lblPointsUsed")
        lbl = TryCast(ctrl, System.Web.UI.WebControls.Label)

        If lbl IsNot Nothing Then
            If ButtonsDisplayed Then
                lbl.Text = visUtilities.FormatLtyPoints(discPointsCost)
            Else
                lbl.Text = "-"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the posted redemptions and then moves on. Any failure, such as too few points or a
    ''' failed save, goes to the error page.
    ''' </summary>
    Private Sub ibtnNext_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles ibtnNext.Click
        Dim strResponse As String

        If RedeemItems(strResponse) Then
            ' Go on
            Response.Redirect(GetNextPageUrl())
        Else
            RedirectToErrorPage()
        End If
    End Sub

    ''' <summary>
    ''' Same redemption step as Next, but a success always goes to the seat selection page rather
    ''' than the URL chosen by GetNextPageUrl.
    ''' </summary>
    Private Sub ibtnSelectSeatsClick_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles ibtnSelectSeatsClick.Click
        Dim strResponse As String

        If RedeemItems(strResponse) Then
            ' Go to select seats page
            Response.Redirect(visUtilities.GetSelectSeatsURL(mstrCurrentLang))
        Else
            RedirectToErrorPage()
        End If
    End Sub

    ''' <summary>
    ''' Drops the current session. A single-session order, or any order when the shopping cart is
    ''' off, is cancelled outright and the user is sent to SessionsURL. With the cart on, a
    ''' multi-session order loses just this session and its concessions, and the user is sent to
    ''' CartNewSessionURL.
    ''' </summary>
    Private Sub ibtnChangeSession_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles ibtnChangeSession.Click
        Dim blnError As Boolean
        Dim strResponse, redirectStr As String

        Try
            ' Default target, used whenever the branches below don't replace it. Dual language
            ' mode adds visLang so the next page keeps the language.
            If visUtilities.GetDualLanguageMode = "Y" Then
                redirectStr = ConfigurationManager.AppSettings("SessionsURL") & "?visLang=" & mstrCurrentLang
            Else
                redirectStr = ConfigurationManager.AppSettings("SessionsURL")
            End If

            If visConfigSettings.EnableShoppingCart() Then
                If Not m_objOrder Is Nothing Then

                    ' An order with an empty CinemaID has nothing to cancel, so it falls through
                    ' to the cart redirect below.
                    If m_objOrder.CinemaID <> "" Then
                        If m_objOrder.Sessions.Count = 1 Then
                            ' Single session order. Fine, do normal cancel
                            CancelOrder()
                            ' Exit Sub inside Try still runs the Finally block, which performs the
                            ' redirect to the SessionsURL value set above.
                            Exit Sub
                        Else
                            ' Multi session order. Check which session this is and if need to cancel, then delete session. If other sessions in order - return here and 'sell' this order to the user again
                            If m_objOrder.CancelSession(CInt(m_objOrder.CurrentSessionID), False, strResponse) = 0 Then
                                ' Need to remove this session's concessions too
                                Dim idx As Integer
                                Dim objConcession As Concession

                                ' Walks backwards so that RemoveAt does not shift the indexes of
                                ' entries not yet visited.
                                For idx = m_objOrder.Concessions.Count - 1 To 0 Step -1
                                    objConcession = m_objOrder.Concessions(idx)
                                    If objConcession.SessionID = m_objOrder.CurrentSessionID Then
                                        m_objOrder.Concessions.RemoveAt(idx)
                                    End If
                                Next

                                ' Saves the order after the session and its concessions are
                                ' removed. This runs only when CancelSession returned 0.
                                m_objOrder.PersistOrder(strResponse)
                            End If

                            If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
                                redirectStr = ConfigurationManager.AppSettings("CartNewSessionURL") & "?visLang=" & mstrCurrentLang
                            Else
                                redirectStr = ConfigurationManager.AppSettings("CartNewSessionURL")
                            End If

                            ' As at the single-session exit, Finally then redirects, here to the
                            ' cart URL just set, whether or not CancelSession succeeded.
                            Exit Sub
                        End If
                    End If
                End If

                ' Reached with the cart enabled when there is no order or it has no cinema;
                ' nothing is cancelled and the user simply goes to the cart page.
                If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
                    redirectStr = ConfigurationManager.AppSettings("CartNewSessionURL") & "?visLang=" & mstrCurrentLang
                Else
                    redirectStr = ConfigurationManager.AppSettings("CartNewSessionURL")
                End If
            Else
                ' Without the shopping cart, the whole order is cancelled, and Finally redirects
                ' to SessionsURL.
                CancelOrder()
            End If
        Catch Ex As Exception
            blnError = True
        Finally
            ' The redirect is done here so that every path, including the Exit Sub paths, ends in
            ' exactly one redirect: the error page if an exception was caught, otherwise
            ' redirectStr.
            If blnError Then
                RedirectToErrorPage()
            Else
                Response.Redirect(redirectStr)
            End If
        End Try
    End Sub

#Region " Declarations "
    ''' <summary>
    ''' Used as the key for every ReadText lookup and for the image-independent error texts, so the
    ''' page's text entries are stored under this value.
    ''' </summary>
    Private Const CLASS_NAME As String = "visPayWithPoints"

    ''' <summary>
    ''' Loaded by GetOrder in Page_Load on every request and replaced again by CancelOrder. All
    ''' other methods assume it is set.
    ''' </summary>
    Private m_objOrder As Vista.Connect.WebClient.Order

    'Current Lang
    Private mstrCurrentLang As String

    ''' <summary>
    ''' Filled only by GetItemDiscounts from the posted hidden field. It stays Nothing when nothing
    ''' was posted, and SetDiscountsOnItems treats that as "no changes".
    ''' </summary>
    Private m_RedeemedItemList() As RedeemableItem
    ''' <summary>
    ''' Running counter behind each row's RowId attribute, advanced once per bound row that has a
    ''' trRedeemableItem.
    ''' </summary>
    Private m_intCurrentItemIndex As Integer = 0

    ''' <summary>
    ''' Both services are resolved from the Ninject kernel when the page instance is created, once
    ''' per request. _seatingSettings is read in OrderTickets.
    ''' </summary>
    Private ReadOnly _internetTicketingConfigurationService As IInternetTicketingConfigurationService = DependencyModule.Kernel.[Get](Of IInternetTicketingConfigurationService)()
    Private ReadOnly _seatingSettings As IConnectSeatingSettings = DependencyModule.Kernel.[Get](Of IConnectSeatingSettings)()

    ''' <summary>
    ''' One entry per repeater row, in both directions of the JSON exchange. The field names become
    ''' the JSON keys that the page script reads and posts back, so renaming a field breaks the
    ''' deserialisation in GetItemDiscounts.
    ''' </summary>
    Private Structure RedeemableItem
        Dim itemId As String
        Dim pointsCost As Decimal
        Dim discPriceInCents As Int64
        Dim valueInCents As Int64
        Dim qty As Integer
        Dim redeemedQty As Integer
    End Structure

#End Region

#Region "Preloading of things onto screen"

    ''' <summary>
    ''' Accepts only "1" or "2" from visLang. Anything else, or dual language mode being off, gives
    ''' "1"; for example visLang=3 becomes "1".
    ''' </summary>
    Private Sub LoadRequestVariables()
        If visConfigSettings.DualLanguageMode Then
            mstrCurrentLang = Request.QueryString("visLang")

            ' Comparing Nothing with "" is True in Visual Basic, so a missing visLang is caught
            ' even though Or evaluates every part.
            If mstrCurrentLang = "" Or mstrCurrentLang Is Nothing Or (mstrCurrentLang <> "1" And mstrCurrentLang <> "2") Then
                'Default to language 1
                mstrCurrentLang = "1"
            End If
        Else
            mstrCurrentLang = "1"
        End If
    End Sub

    ''' <summary>
    ''' Builds the list of rows: each eligible ticket once, and each eligible concession repeated
    ''' once per unit ordered. It then binds the repeater and writes the script data for the same
    ''' list.
    ''' </summary>
    Private Sub LoadPayWithPointsItems()
        Dim AllItems As New ArrayList
        Dim Tickets As ArrayList
        Dim Concessions As ArrayList
        Dim Concession As Concession
        Dim AddedCount As Integer

        ' Get Available items on the order
        If m_objOrder.ItemsAvailableForLtyPointsDiscountPayment(Tickets, Concessions) Then
            AllItems.AddRange(Tickets)

            For Each Concession In Concessions
                ' A concession with OrderI_intQty 3 adds the same object three times, giving three
                ' rows that share one JSON id. A quantity of 0 adds no rows.
                For AddedCount = 0 To Concession.OrderI_intQty - 1
                    ' Make a row for each concession
                    AllItems.Add(Concession)
                Next
            Next
        End If

        ' With nothing eligible (or when the order call returns False), the repeater is left
        ' unbound and shows no rows.
        If AllItems.Count > 0 Then
            rptPayWithPoints.DataSource = AllItems
            rptPayWithPoints.DataBind()
        End If

        ' Called even for an empty list, so the balance, total, points used and saved values are
        ' always present for the page script.
        AddJavaScriptDataToPage(AllItems)
    End Sub

    ''' <summary>
    ''' Writes one script block declaring page variables. The item array is parallel to OrderItems,
    ''' the balance comes from the first entry of the member's BalanceList, the total comes from
    ''' GetCurrentOrderTotal, and the points used and amount saved are summed here.
    ''' </summary>
    Private Sub AddJavaScriptDataToPage(ByVal OrderItems As ArrayList)
        Dim strbJsonData As New StringBuilder
        Dim Ticket As Ticket
        Dim Concession As Concession
        Dim serializer As JavaScriptSerializer
        Dim RedeemableItems() As RedeemableItem
        Dim DiscountedPrice As Int64
        Dim PointsUsed As Decimal

        strbJsonData.AppendLine("<script type=""text/javascript"">")

        serializer = New JavaScriptSerializer()

        ' When there are no items, m_orderItemsJsonString is not declared at all; only the other
        ' four variables are written.
        If OrderItems IsNot Nothing AndAlso OrderItems.Count > 0 Then
            ' Sized to match OrderItems so that index idx in the JSON equals the repeater row at
            ' the same position.
            ReDim RedeemableItems(OrderItems.Count - 1)

            For idx As Integer = 0 To OrderItems.Count - 1
                If TypeOf OrderItems(idx) Is Ticket Then
                    ' Push this item onto the RedeemableItems array
                    Ticket = CType(OrderItems(idx), Ticket)

                    RedeemableItems(idx) = New RedeemableItem
                    RedeemableItems(idx).itemId = GetOrderItemJsonId(Ticket)
                    RedeemableItems(idx).pointsCost = Ticket.DiscountPointsCost
                    RedeemableItems(idx).valueInCents = Ticket.TicketPriceinCents

                    RedeemableItems(idx).discPriceInCents = Ticket.DiscountPrice
                    RedeemableItems(idx).qty = 1
                    ' A ticket row is fully redeemed (1) or not (0), following ApplyDiscount,
                    ' which matches the row display in ItemDataBound.
                    RedeemableItems(idx).redeemedQty = CInt(IIf(Ticket.ApplyDiscount, 1, 0))

                    If Ticket.ApplyDiscount Then
                        PointsUsed += Ticket.DiscountPointsCost
                        ' The saving per redeemed ticket is full price minus discount price. For
                        ' example, 1500 cents with a DiscountPrice of 500 adds 1000 to the amount
                        ' saved.
                        DiscountedPrice += Ticket.TicketPriceinCents - Ticket.DiscountPrice
                    End If
                ElseIf TypeOf OrderItems(idx) Is Concession Then
                    Concession = CType(OrderItems(idx), Concession)

                    Dim dataID As String = GetOrderItemJsonId(Concession)

                    RedeemableItems(idx) = New RedeemableItem
                    RedeemableItems(idx).itemId = dataID
                    RedeemableItems(idx).pointsCost = Concession.DiscountPointsCost

                    ' Set the Discount Price.  Note this is the total discount price, not the per unit discount price
                    RedeemableItems(idx).discPriceInCents = Concession.DiscountPrice

                    ' Set the value. Note this is the total price of the item.  Some callng scripts were assuming the price in cents
                    ' was per unit price so would multiply by the qty.  Others were already dealing with the total price.
                    ' Set this to the total price to make all calls consistant
                    RedeemableItems(idx).valueInCents = Concession.OrderI_intPriceInCents

                    ' Set the qty to the total number of the item, not just the number for this row
                    ' Note the redeemedQty will count the number of times the item is redeemed for this row.
                    RedeemableItems(idx).qty = 1

                    ' Check how many of this item are already in the array
                    Dim RowsRedeemed As Integer = (From item As RedeemableItem In RedeemableItems
                                                   Where item.itemId = dataID AndAlso _
                                                         item.redeemedQty = 1
                                               Select item).Count

                    ' Entries not yet filled have no itemId and never match, so this counts only
                    ' earlier rows of the same concession. The first DiscountQty rows are marked
                    ' redeemed, the same rule ItemDataBound uses for the row display.
                    If RowsRedeemed < Concession.DiscountQty Then
                        RedeemableItems(idx).redeemedQty = 1
                    Else
                        RedeemableItems(idx).redeemedQty = 0
                    End If

                    ' Only redeemed rows add their points and their saving (item price minus
                    ' DiscountPrice) to the totals written below.
                    If RedeemableItems(idx).redeemedQty <> 0 Then
                        PointsUsed += Concession.DiscountPointsCost
                        DiscountedPrice += Concession.OrderI_intPriceInCents - Concession.DiscountPrice
                    End If
                End If
            Next

            ' Set the JSON Object for all order items
            strbJsonData.AppendFormat("var m_orderItemsJsonString = '{0}';", serializer.Serialize(RedeemableItems))
            strbJsonData.AppendLine()

        End If

        ' Set the JSON object for the Points Available
        strbJsonData.AppendFormat("var m_PointsAvailable = {0};", DirectCast(m_objOrder.LoyaltyMemberData.BalanceList(0), BalanceType).PointsRemaining)
        strbJsonData.AppendLine()

        ' Pass in the Order Total
        strbJsonData.AppendFormat("var m_OrderTotalInCents = {0};", GetCurrentOrderTotal())
        strbJsonData.AppendLine()

        ' Set the JSON Object for the Points Used
        strbJsonData.AppendFormat("var m_intPointsUsed = {0};", PointsUsed)

        ' Set the JSON Object for the saved amount
        strbJsonData.AppendFormat("var m_intAmountSavedInCents = {0};", DiscountedPrice)

        ' Close the script block
        strbJsonData.AppendLine("</script>")

        ' Write the code to the browser.
        Me.Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "JSON Objects", strbJsonData.ToString)
    End Sub

    ''' <summary>
    ''' Builds the shared row id: "T-" plus the ticket id, or "C-" plus the concession item id. The
    ''' same function feeds the repeater attributes, the emitted JSON and the matching in
    ''' SetDiscountsOnItems.
    ''' </summary>
    Private Function GetOrderItemJsonId(ByVal OrderItem As Object) As String
        Dim Ticket As Ticket
        Dim Concession As Concession

        If TypeOf OrderItem Is Ticket Then
            Ticket = CType(OrderItem, Ticket)

            If Ticket.IsTicketPackage = False Then
                Return "T-" & CStr(Ticket.TicketID)
            Else
                ' A package ticket is identified by its first package ticket's id, so
                ' PackageTickets must hold at least one entry.
                Return "T-" & CStr(Ticket.PackageTickets(0).TicketID)
            End If
        ElseIf TypeOf OrderItem Is Concession Then
            Concession = CType(OrderItem, Concession)

            ' Every unit of a concession item gets the same id, which is why redemption is counted
            ' per row rather than per id.
            Return "C-" & Concession.Item_strItemId
        End If

        ' Any other object gets an empty id, which matches no posted entry.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Reads the posted redemption list and applies it to the order. True means the points covered
    ''' the selection and the order was saved, or that nothing was posted.
    ''' </summary>
    Private Function RedeemItems(ByRef ResponseMsg As String) As Boolean
        GetItemDiscounts()

        If Not SetDiscountsOnItems() Then
            ' No message is supplied on failure; callers only test the Boolean.
            ResponseMsg = ""
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Pays the items the member chose (m_RedeemedItemList, one entry a row) with points: a ticket
    ''' row redeems its ticket, and the redeemed rows of a concession give its DiscountQty. The order
    ''' is saved only when the member's points cover them all; False otherwise.
    ''' </summary>
    Private Function SetDiscountsOnItems() As Boolean
        Dim tickets As ArrayList = Nothing
        Dim concessions As ArrayList = Nothing
        Dim strResponse As String = ""

        ' No posted list means no redemption changes, so the order is neither changed nor saved
        ' and the result is success.
        If m_RedeemedItemList Is Nothing Then Return True
        m_objOrder.ItemsAvailableForLtyPointsDiscountPayment(tickets, concessions)
        For Each ticket As Ticket In tickets
            ' A ticket is discounted if any posted row with its id has redeemedQty above 0, and
            ' undiscounted otherwise, so an earlier redemption can be undone.
            ticket.ApplyDiscount = m_RedeemedItemList.Any(Function(item) item.itemId = GetOrderItemJsonId(ticket) AndAlso item.redeemedQty > 0)
        Next
        For Each concession As Concession In concessions
            ' Posted redeemedQty values for the concession's id are summed and capped at the
            ' ordered quantity. For example, rows 1, 1, 0 for quantity 3 give DiscountQty 2; five
            ' rows of 1 for quantity 3 give 3.
            concession.DiscountQty = Math.Min(concession.OrderI_intQty, m_RedeemedItemList.Where(Function(item) item.itemId = GetOrderItemJsonId(concession)).Sum(Function(item) item.redeemedQty))
        Next

        ' AndAlso skips PersistOrder when the points check fails, so the order is saved only when
        ' the member can afford the selection.
        Return ValidateItemDiscount() AndAlso m_objOrder.PersistOrder(strResponse)
    End Function

    ''' <summary>
    ''' Chooses where Next leads. Seat selection is required when the session's seats are not yet
    ''' selected and some ticket uses seat allocation, or, with ForceSeatSelection, when seats are
    ''' allocated and some ticket uses allocation. Every other case goes to payment.
    ''' </summary>
    Private Function GetNextPageUrl() As String
        Dim AllocatedSeating, removeFrames As Boolean
        Dim sessionObject As Session
        Dim ticketObject As Ticket
        Dim blnSeatSelectionNeeded As Boolean

        Dim NewURL As String

        Dim SeatsSelected As visUtilities.SessionSeating

        SeatsSelected = CheckAllSessionSeatsAllocated()
        ' Only the order's current session is inspected, not its other sessions.
        sessionObject = m_objOrder.Sessions.Session(CInt(m_objOrder.CurrentSessionID))

        'seats not allocated
        For Each ticketObject In sessionObject.Tickets
            If ticketObject.IsSeatAllocationOn Then
                AllocatedSeating = True
                Exit For
            End If
        Next

        blnSeatSelectionNeeded = (SeatsSelected = visUtilities.SessionSeating.ALLOCATED_CANT_GROUP AndAlso AllocatedSeating)

        ' For example, seats selected with allocated seating, ForceSeatSelection on and an
        ' allocating ticket give ALLOCATED_OK, so the user still goes to seat selection.
        If blnSeatSelectionNeeded Or (SeatsSelected = visUtilities.SessionSeating.ALLOCATED_OK And visConfigSettings.ForceSeatSelection And AllocatedSeating) Then
            'redirect to select seats page for the session
            NewURL = visUtilities.GetSelectSeatsURL(mstrCurrentLang)
        Else
            ' The payment URL is derived from the referring page and the language settings.
            NewURL = visUtilities.GetPaymentPageURL(Request.ServerVariables("HTTP_REFERER"), visConfigSettings.DualLanguageMode, mstrCurrentLang, removeFrames)
        End If

        Return NewURL
    End Function

    ''' <summary>
    ''' Maps the current session to ALLOCATED_OK (seats chosen, allocated seating), FREE_SEATING
    ''' (seats chosen, free seating) or ALLOCATED_CANT_GROUP (no seats chosen).
    ''' </summary>
    Private Function CheckAllSessionSeatsAllocated() As visUtilities.SessionSeating
        Dim Response As visUtilities.SessionSeating
        Dim sessionObject As Session

        Try
            sessionObject = m_objOrder.Sessions.Session(CInt(m_objOrder.CurrentSessionID))

            If sessionObject.SeatsSelected Then
                If sessionObject.AllocatedSeating Then
                    Response = visUtilities.SessionSeating.ALLOCATED_OK
                Else
                    Response = visUtilities.SessionSeating.FREE_SEATING
                End If
            Else
                Response = visUtilities.SessionSeating.ALLOCATED_CANT_GROUP
            End If
        Catch ex As Exception
            DataServices.ClientErrorMgr(-1, ex.Message.ToString, "visPayWithPoints - CheckAllSessionSeatsAllocated", visUtilities.GetDBAppId)
            ' A failure reading the session is logged and treated like "seats not selected", which
            ' pushes the user toward seat selection.
            Response = visUtilities.SessionSeating.ALLOCATED_CANT_GROUP
        Finally
            ' Setting the function name in Finally makes the chosen value the result on both the
            ' normal and the exception path.
            CheckAllSessionSeatsAllocated = Response
        End Try
    End Function

    ''' <summary>
    ''' Deserialises the hidden field txtRedeemedItemList, a JSON array of RedeemableItem objects,
    ''' into m_RedeemedItemList. An empty or missing field leaves the list as it was.
    ''' </summary>
    Private Sub GetItemDiscounts()
        Dim StrFromPage As String
        Dim deserializer As JavaScriptSerializer

        If Not String.IsNullOrEmpty(Request("txtRedeemedItemList")) Then
            StrFromPage = Request("txtRedeemedItemList")

            deserializer = New JavaScriptSerializer()
            ' JSON keys are matched to the structure's public fields by name, such as itemId and
            ' redeemedQty.
            m_RedeemedItemList = deserializer.Deserialize(Of RedeemableItem())(StrFromPage)
        End If
    End Sub

    ''' <summary>
    ''' Adds a concession to the given order with all of the concession's own values except
    ''' DiscountQty, which is taken from the argument. The parameter named m_objOrder hides the page
    ''' field, so the order passed in is the one changed.
    ''' </summary>
    Private Function AddConcessionToOrder(ByVal concession As Concession, ByVal m_objOrder As Order, ByVal DiscountQty As Integer) As Boolean
        Return m_objOrder.Concessions.Add(concession.Item_strItemId,
                                          concession.OrderI_intQty,
                                          CInt(concession.SessionID),
                                          concession.DeliveryCode,
                                          concession.BackOrder,
                                          concession.PromotionCode,
                                          concession.PromotionReportCode,
                                          concession.OrderI_intPriceInCents,
                                          concession.DiscountPrice,
                                          concession.ApplyDiscount,
                                          DiscountQty,
                                          concession.DiscountCodeToApply,
                                          concession.DiscountPointsCost,
                                          concession.LoyaltyRecognitionId,
                                          concession.LoyaltyRecognitionSequence)
    End Function

    ''' <summary>
    ''' To determine if user has enough points to cover the redemption total of the selected items
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ValidateItemDiscount() As Boolean
        'this checks if there are enough points to pay for all selected items
        Return m_objOrder.CheckLtyPointsDiscountPaymentIsValid()
    End Function

    ''' <summary>
    ''' Orders the current session's tickets with the cinema if that has not been done yet, maps the
    ''' return code to logging and an error flag, backs the tickets out on failure, saves the order
    ''' and refreshes the loyalty session. It returns True when no error was flagged.
    ''' </summary>
    Private Function OrderTickets() As Boolean
        Dim blnError As Boolean

        'Pt1 - order tickets if not done so already
        Dim strSofaSetting As String
        Dim strErrorMsg As String

        Dim blnSofaEnabled As Boolean

        Dim lngReturn As Integer
        Dim lngReturn2 As Integer
        Dim strResponse As String
        Dim sessionObject As Session

        Dim objDataServices As DataServices = visUtilities.GetDataServices()

        sessionObject = m_objOrder.Sessions.Session(CInt(m_objOrder.CurrentSessionID))

        ' Tickets already ordered only need the order saved, which is done in the Else branch
        ' below.
        If sessionObject.SeatsOrdered = False Then
            'get sofa setting
            'added uppercase to change incase of sofa and small s as this was causing a problem
            Try
                ' Sofa seating is on only when the DisplaySofas setting is "Y" and the cinema's
                ' flag is "Y" in any case. Any failure reading the cinema setting turns it off.
                strSofaSetting = CStr(visUtilities.Nz(objDataServices.GetCinemaSofaSetting(m_objOrder.CinemaID, strResponse).Tables(0).Rows(0)("Cinema_strIsSofaEnabled"), ""))
                blnSofaEnabled = (visUtilities.Nz(System.Configuration.ConfigurationManager.AppSettings("DisplaySofas"), "N") = "Y" And UCase(strSofaSetting) = "Y")
            Catch ex As Exception
                blnSofaEnabled = False
            End Try

            ' When sofa seat selection is automated, sofa handling is switched off for this call
            ' regardless of the settings above.
            If _seatingSettings.AutomateSeatSelectionForSofaSeating Then
                blnSofaEnabled = False
            End If

            lngReturn = m_objOrder.OrderTickets(sessionObject.SessionId, blnSofaEnabled, strResponse)

            'Pt2 - Check return codes on whether to do something or to not
            Select Case lngReturn
                ' 0 is success with nothing to log; the seat check happens below.
                Case 0

                Case -1
                    blnError = True
                    DataServices.ClientErrorMgr(-1, "Could not connect to the cinema. If this has been working previously check network is Ok. If setting up the site, make sure SalesSrvr setup correctly at the cinema", "visPayWithPoints - RedeemItemsAndOrderTickets", visUtilities.GetDBAppId)
                    strErrorMsg = visUtilities.ReadText(CLASS_NAME, mstrCurrentLang, "lblError_ContactCinema", "")

                Case -2
                    DataServices.ClientErrorMgr(-1, "There was a problem connecting, updating or querying the main information database (VISTAIT).", "visPayWithPoints - RedeemItemsAndOrderTickets", visUtilities.GetDBAppId)
                    blnError = True

                Case 2
                    blnError = True
                    DataServices.ClientErrorMgr(-1, "User attempted to order more tickets than available for remote sales devices. If you think there should be tickets left, check the remote sales cutoff level at the cinema", "visPayWithPoints - RedeemItemsAndOrderTickets", visUtilities.GetDBAppId)
                    strErrorMsg = visUtilities.ReadText(CLASS_NAME, mstrCurrentLang, "lblError_Availability", "")

                ' Code 3 is logged but not flagged as an error: the tickets were ordered even
                ' though the seats could not be placed in one row.
                Case 3
                    DataServices.ClientErrorMgr(-1, "Ordered tickets Ok but could not allocate seats in a single row.", "visPayWithPoints - RedeemItemsAndOrderTickets", visUtilities.GetDBAppId)

                Case 5
                    blnError = True
                    DataServices.ClientErrorMgr(-1, "Technical problem at the cinema. Check the SalesServer and VistaDBEngine logs at the cinema.", "visPayWithPoints - RedeemItemsAndOrderTickets", visUtilities.GetDBAppId)
                    strErrorMsg = visUtilities.ReadText(CLASS_NAME, mstrCurrentLang, "lblError_TechnicalCinema", "")

                Case -16
                    DataServices.ClientErrorMgr(-1, "Tickets Ordered OK.  However an Error was Encountered Resolving Ticket Records returned from the Selected Cinema", "visPayWithPoints - RedeemItemsAndOrderTickets", visUtilities.GetDBAppId)
                    blnError = True

                ' -31 is flagged as an error with a loyalty sign-in message but is not logged.
                Case -31
                    blnError = True
                    strErrorMsg = visUtilities.ReadText(CLASS_NAME, mstrCurrentLang, "lblError_LoyaltyNotSignedIn", "")

                Case 41
                    blnError = True
                    DataServices.ClientErrorMgr(-1, "User attempted to order tickets to a session that cannot be sold on this sales channel.", "visPayWithPoints - RedeemItemsAndOrderTickets", visUtilities.GetDBAppId)
                    strErrorMsg = visUtilities.ReadText(CLASS_NAME, mstrCurrentLang, "lblError_NotAvailForSalesChannel", "")

                Case 45
                    blnError = True
                    DataServices.ClientErrorMgr(-1, "User attempted to order a voucher ticket with an invalid barcode.", "visPayWithPoints - RedeemItemsAndOrderTickets", visUtilities.GetDBAppId)
                    strErrorMsg = visUtilities.ReadText(CLASS_NAME, mstrCurrentLang, "lblError_InvalidVoucherInOrder", "")

                ' Any unlisted code is logged with the response text from the order call and
                ' treated as an error.
                Case Else
                    DataServices.ClientErrorMgr(-1, strResponse, "visPayWithPoints - RedeemItemsAndOrderTickets", visUtilities.GetDBAppId)
                    blnError = True
            End Select

            'Pt3 - If we had an error with seat allocation then fix here
            If lngReturn = 0 Then
                ' After a successful order with no seats selected, the order is cancelled unless
                ' manual seat selection is enabled, in which case the user can pick seats later.
                If Not sessionObject.SeatsSelected Then
                    'Couldnt get tickets with seats in a single row so prompt user to remove and re-add tickets and cancel this order
                    If Not visConfigSettings.EnableManualSeatSelection() Then
                        blnError = True
                        strErrorMsg = visUtilities.ReadText(CLASS_NAME, mstrCurrentLang, "lblError_CouldNotAllocateRow", "")

                        CancelOrder()
                        ' Leaves without setting the result, so the function returns False and the
                        ' loyalty session is not refreshed.
                        Exit Function
                    End If
                End If
            Else
                'Remove tickets
                lngReturn2 = m_objOrder.RemoveTickets(sessionObject.SessionId, True, strResponse)

                ' On any non-zero order code the tickets are removed and the order saved. A
                ' failure in either step only adds to the error flag.
                If lngReturn2 <> 0 Then
                    DataServices.ClientErrorMgr(-1, "Error Removing Tickets which could not be ordered - Please Cancel Order before continuing", "visPayWithPoints - RedeemItemsAndOrderTickets", visUtilities.GetDBAppId)
                    blnError = True
                End If

                If Not m_objOrder.PersistOrder(strResponse) Then
                    DataServices.ClientErrorMgr(-1, "Error persisting order. There may be a problem connecting to, querying, or updating the VISTAIT database. Please Cancel Order before continuing", "visPayWithPoints - RedeemItemsAndOrderTickets", visUtilities.GetDBAppId)
                    blnError = True
                End If
            End If
        Else

            ' Tickets were already ordered, so only the current order state is saved.
            If Not m_objOrder.PersistOrder(strResponse) Then
                DataServices.ClientErrorMgr(-1, "Error persisting order. There may be a problem connecting to, querying, or updating the VISTAIT database. Please Cancel Order before continuing", "visPayWithPoints - RedeemItemsAndOrderTickets", visUtilities.GetDBAppId)
                blnError = True
            End If
        End If

        'Pt 6 - Need to refresh the loyalty session
        Call UpdateLoyaltySession()

        ' True only when no step above set the error flag.
        Return Not blnError

    End Function

    ''' <summary>
    ''' Reloads the order and asks for it to be cancelled. If that fails, it moves the order aside
    ''' to be cancelled later. It returns False only when both of these fail or an exception occurs,
    ''' and it never redirects.
    ''' </summary>
    Private Function CancelOrder() As Boolean
        Dim strResponse As String
        Dim blnError As Boolean

        Try
            'Pt 1 - If there is an order then cancel it, if not there is no use doing anything
            GetOrder()

            ' Reloading first means the cancel works on the stored order, not on the in-memory
            ' copy changed earlier in this request.
            If m_objOrder.Cancel(strResponse) Then
            Else
                DataServices.ClientErrorMgr(-1, "Could not cancel the order, probably could not contact cinema. Order moved for cancelling when cinema comes back online", "visPayWithPoints - CancelOrder", visUtilities.GetDBAppId)
                'The cinema is unreachable so we need to move the order for cancelling later (we may not be able to cancel due to many different linits)
                If Not m_objOrder.MoveOrderForCancelling(strResponse) Then
                    'Could not cancel order, could not move order for cancelling later... this is a serious error
                    DataServices.ClientErrorMgr(-1, "There was not only a problem cancelling your order (cinema may be unreachable) but there was also a problem moving your order for cancelling later on and deleting it. Technical personnel will be needed before this user can carry on with sales.", "visPayWithPoints - CancelOrder", visUtilities.GetDBAppId)
                    ' Only this double failure (no cancel and no move) makes the result False.
                    blnError = True
                End If
            End If
        Catch ex As Exception
            DataServices.ClientErrorMgr(-1, ex.Message.ToString, "visPayWithPoints - CancelOrder", visUtilities.GetDBAppId)
            blnError = True
        Finally
            ' The result is set in Finally so that the exception path also returns a value.
            If blnError Then
                'Dont Redirect, do the error there
                CancelOrder = False
            Else
                CancelOrder = True
            End If
        End Try
    End Function

    ''' <summary>
    ''' Extends the member's loyalty browser session, but only when an order with loyalty member
    ''' data is loaded.
    ''' </summary>
    Private Sub UpdateLoyaltySession()
        Dim strResponse As String

        If Not m_objOrder Is Nothing Then
            If Not m_objOrder.LoyaltyMemberData Is Nothing Then
                ' The session limit passed is the site's time limit plus the loyalty timeout
                ' buffer.
                m_objOrder.RefreshBrowserSession(visUtilities.GetUserLoyaltyID(Context), visConfigSettings.LoyaltyTimeout, visConfigSettings.TimeLimit + visConfigSettings.LoyaltyTimeoutBuffer, strResponse)
            End If
        End If
    End Sub
#End Region

#Region "Control settings and setting links on buttons"

    ''' <summary>
    ''' These two buttons navigate in the browser and return false, so clicking them causes no
    ''' postback and no redemption is applied.
    ''' </summary>
    Private Sub SetLinks()
        Dim onClientTemplate As String

        onClientTemplate = "javascript:window.location='{0}'; return false;"
        ibtnSelectConcessions.OnClientClick = String.Format(onClientTemplate, visUtilities.GetSelectConcessionsURL(mstrCurrentLang))
        ibtnChangeTickets.OnClientClick = String.Format(onClientTemplate, visUtilities.GetChangeTicketsUrl(mstrCurrentLang))
    End Sub

    ''' <summary>
    ''' Hides Select Seats unless the session has allocated seating, manual seat selection is
    ''' enabled and at least one ticket uses seat allocation. It also hides Select Concessions when
    ''' concession sales are off.
    ''' </summary>
    Private Sub SetControlVisibility()
        Dim blnSeatAl, AllocatedSeating As Boolean
        Dim sessionObject As Session

        sessionObject = m_objOrder.Sessions.Session(CInt(m_objOrder.CurrentSessionID))

        blnSeatAl = sessionObject.AllocatedSeating

        'seats not allocated
        For Each ticketObject As Ticket In sessionObject.Tickets
            If ticketObject.IsSeatAllocationOn Then
                AllocatedSeating = True
                Exit For
            End If
        Next

        ' Any one of the three conditions failing is enough to hide the button.
        If blnSeatAl = False Or visConfigSettings.EnableManualSeatSelection = False Or AllocatedSeating = False Then
            ibtnSelectSeatsClick.Visible = False
        End If

        'Concessions
        If visConfigSettings.AllowConcessionSales = False Then
            ibtnSelectConcessions.Visible = False
        End If

    End Sub
#End Region

#Region "Setting Text"
    ''' <summary>
    ''' Fills the labels through ReadText for the current language under the CLASS_NAME key. The
    ''' order summary starts at the member's first balance, zero points used, zero saved and the
    ''' current order total.
    ''' </summary>
    Private Sub SetText()
        'Static text
        lblBlurb.Text = visUtilities.ReadText(CLASS_NAME, mstrCurrentLang, "lblBlurb", "You can use your loyalty points to redeem items in your order. The 'Redeem' buttons appears next to only those items you have sufficient points to redeem. Click 'Redeem' to use points to redeem those individual items and 'Undo' to reverse this action.")
        lblItemHeader.Text = visUtilities.ReadText(CLASS_NAME, mstrCurrentLang, "lblItemHeader", "Item")
        lblPriceHeader.Text = visUtilities.ReadText(CLASS_NAME, mstrCurrentLang, "lblPriceHeader", "Price")
        lblPointsRequiredHeader.Text = visUtilities.ReadText(CLASS_NAME, mstrCurrentLang, "lblPointsRequiredHeader", "Points Required")
        lblPointsUsedHeader.Text = visUtilities.ReadText(CLASS_NAME, mstrCurrentLang, "lblPointsUsedHeader", "Points Used")
        lblTotalPointsAvailableLabel.Text = visUtilities.ReadText(CLASS_NAME, mstrCurrentLang, "lblTotalPointsAvailableLabel", "Total Points Available")
        lblTotalPointsUsedLabel.Text = visUtilities.ReadText(CLASS_NAME, mstrCurrentLang, "lblTotalPointsUsedLabel", "Total Points Used")
        lblAmountSavedLabel.Text = visUtilities.ReadText(CLASS_NAME, mstrCurrentLang, "lblAmountSavedLabel", "Amount Saved Using Points")
        lblOrderTotalLabel.Text = visUtilities.ReadText(CLASS_NAME, mstrCurrentLang, "lblOrderTotalLabel", "TOTAL PAYABLE")

        ' Initial loading set the values for the order labels.  As the Javascript updates them after
        ' the user performs points redemption they will format the values on the client.
        lblTotalPointsAvailableValue.Text = visUtilities.FormatLtyPoints(DirectCast(m_objOrder.LoyaltyMemberData.BalanceList(0), BalanceType).PointsRemaining)
        lblTotalPointsUsedValue.Text = visUtilities.FormatLtyPoints(0D)
        lblAmountSavedValue.Text = visUtilities.FormatCcy(0L)
        ' The starting total already reflects discounts stored on the order, using the same sum
        ' the script block receives.
        lblOrderTotalValue.Text = visUtilities.FormatCcy(GetCurrentOrderTotal())
    End Sub
#End Region

#Region "Changing Images in other language"
    ''' <summary>
    ''' Language "2" takes every button image from Images/Lang2; every other value uses Images.
    ''' </summary>
    Private Sub SetImagePathsForCurrentLang()
        If mstrCurrentLang = "2" Then
            ibtnChangeSession.ImageUrl = "Images/Lang2/changesession.gif"
            ibtnSelectSeatsClick.ImageUrl = "Images/Lang2/selectseats.gif"
            ibtnSelectConcessions.ImageUrl = "Images/Lang2/selectconcessions.gif"
            ibtnChangeTickets.ImageUrl = "Images/Lang2/ChangeTickets.gif"
            ibtnNext.ImageUrl = "Images/Lang2/next.gif"
        Else
            ibtnChangeSession.ImageUrl = "Images/changesession.gif"
            ibtnSelectSeatsClick.ImageUrl = "Images/selectseats.gif"
            ibtnSelectConcessions.ImageUrl = "Images/selectconcessions.gif"
            ibtnChangeTickets.ImageUrl = "Images/ChangeTickets.gif"
            ibtnNext.ImageUrl = "Images/next.gif"
        End If
    End Sub
#End Region

#Region " Methods "
    ''' <summary>
    ''' Loads the order for the user's session into m_objOrder and marks it as using user-selected
    ''' seating. Every failure is logged and returns False, leaving m_objOrder unset or as the
    ''' lookup left it.
    ''' </summary>
    Private Function GetOrder() As Boolean
        Dim UserSessionId As String
        Dim strResponse As String

        Try
            'get order
            UserSessionId = visUtilities.GetUserSessionID(Context)

            ' A blank session id means the user cannot be identified, so no order lookup is
            ' attempted.
            If Trim(UserSessionId) = "" Then
                'You have got a problem because you cannot determine which user this is and make an order for them, unless they are a hacker.
                'If they are a hacker then your problem is handled, catch here
                DataServices.ClientErrorMgr(-1, "Customer ID cannot be resolved, therefore could not make an order for this customer as could not uniquely identify them. This should not happen, potentially someone trying to hack the site, so catch here.", "visPayWithPoints - GetOrder", visUtilities.GetDBAppId)
                GetOrder = False
                Exit Function
            End If

            m_objOrder = visUtilities.GetOrder(UserSessionId, strResponse)

            ' The lookup must both return an object and report "OK"; either failing counts as no
            ' order.
            If m_objOrder Is Nothing Or strResponse <> "OK" Then
                'MAJOR ERROR - Cant get an order back from the database
                DataServices.ClientErrorMgr(-1, "There was a problem getting your local order.", "visPayWithPoints - GetOrder", visUtilities.GetDBAppId)
                GetOrder = False
                Exit Function
            End If

            ' Set on every successful load, before any other method uses the order.
            m_objOrder.UserSelectedSeating = True

        Catch ex As Exception
            DataServices.ClientErrorMgr(-1, "Error retrieving order data" & ex.Message.ToString, "visPayWithPoints - GetOrder", visUtilities.GetDBAppId)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Sums the payable total in cents: the current session's tickets (with packages expanded) plus
    ''' every concession held directly on the order, using discounted prices where discounts apply.
    ''' </summary>
    Private Function GetCurrentOrderTotal() As Int64
        Dim objSession As Session
        Dim CurOrderTotal As Int64 = 0

        objSession = m_objOrder.Sessions.Session(CInt(m_objOrder.CurrentSessionID))

        For Each objTicket As Ticket In objSession.Tickets
            ' Package contents are priced by the package ticket's own ApplyDiscount flag, not by
            ' flags on the contained items.
            If objTicket.IsTicketPackage Then
                ' Tickets
                For Each objTicket2 As Ticket In objTicket.PackageTickets
                    If objTicket.ApplyDiscount Then
                        CurOrderTotal += objTicket2.DiscountPrice
                    Else
                        CurOrderTotal += objTicket2.TicketPriceinCents
                    End If
                Next

                ' Concessions
                For Each objConcession As Concession In objTicket.PackageConcessions
                    If objTicket.ApplyDiscount Then
                        ' Package concessions are charged per unit, so the price is multiplied by
                        ' the quantity in both branches.
                        CurOrderTotal += objConcession.DiscountPrice * objConcession.OrderI_intQty
                    Else
                        CurOrderTotal += objConcession.OrderI_intPriceInCents * objConcession.OrderI_intQty
                    End If
                Next
            Else
                If objTicket.ApplyDiscount Then
                    CurOrderTotal += objTicket.DiscountPrice
                Else
                    CurOrderTotal += objTicket.TicketPriceinCents
                End If
            End If
        Next

        ' This loop covers all of the order's concessions, with no filter on session.
        If m_objOrder.Concessions IsNot Nothing Then
            For Each objConcession As Concession In m_objOrder.Concessions
                If objConcession.ApplyDiscount Then
                    ' Undiscounted units pay full price and discounted units pay DiscountPrice.
                    ' For example, price 400, quantity 3, DiscountQty 2 and DiscountPrice 100 give
                    ' 400×1 + 100×2 = 600.
                    CurOrderTotal += objConcession.OrderI_intPriceInCents * (objConcession.OrderI_intQty - objConcession.DiscountQty) + _
                                     objConcession.DiscountPrice * objConcession.DiscountQty
                Else
                    CurOrderTotal += objConcession.OrderI_intPriceInCents * objConcession.OrderI_intQty
                End If
            Next
        End If

        Return CurOrderTotal
    End Function

    ''' <summary>
    ''' Sends the user to visError.aspx, adding visLang in dual language mode so the error page
    ''' keeps the current language.
    ''' </summary>
    Private Sub RedirectToErrorPage()
        If visUtilities.GetDualLanguageMode = "Y" Then
            Response.Redirect("visError.aspx?visLang=" & mstrCurrentLang)
        Else
            Response.Redirect("visError.aspx")
        End If
    End Sub

#End Region


End Class
