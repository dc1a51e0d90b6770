Option Explicit On
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Configuration

Imports Vista.Connect.WebClient

Imports Ninject
Imports Vista.Connect.Services
Imports Vista.Connect.Configuration
Imports Vista.Web
Imports Vista.Web.Repository
Imports InternetTicketing.Infrastructure.Routing
Imports InternetTicketing.Domain.Services

Public Class visWebPaymentConfirm
    Inherits System.Web.UI.Page

    Protected WithEvents frmWebPaymentConfirm As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents visOrderSummary As norraNix.visOrderSummary
    Protected WithEvents tblError As Table
    Protected WithEvents countdownTimer As InternetTicketing.Controls.WebForms.CountdownControl
    Protected WithEvents lblWelcome As System.Web.UI.WebControls.Label
    Protected WithEvents lblAbovePayDetail As System.Web.UI.WebControls.Label
    Protected WithEvents tblExtraCardDetails As System.Web.UI.WebControls.Table
    Protected WithEvents imgProcessing As System.Web.UI.WebControls.Image
    Protected WithEvents lblPaymentWarning As System.Web.UI.WebControls.Label
    Protected WithEvents lblBackOptions As System.Web.UI.WebControls.Label
    Protected WithEvents rowSingleSessionNavButtons As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lnkChangeTickets As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents imgChangeTickets As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents lnkChangeSeats As HtmlControls.HtmlAnchor
    Protected WithEvents imgChangeSeats As HtmlControls.HtmlImage
    Protected WithEvents lnkChangeConcessions As HtmlControls.HtmlAnchor
    Protected WithEvents imgChangeConcessions As HtmlControls.HtmlImage
    Protected WithEvents ibtnCancel As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lnkCancelOrder As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents imgCancelOrder As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents lblVerify As System.Web.UI.WebControls.Label

    Protected WithEvents txtPayClick As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtPaymentAttempts As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtMovieName As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtMovieRating As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCinemaName As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtSessionDate As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtSessionTime As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtTicketInfo As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtConcessionInfo As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtPointsCost As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtOrderTotal As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCinemaOpName As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtTechnicalDetails As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtPrintAtHome As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCinEmailDisplayName As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCinEmailFromAddress As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtDateOrderChanged As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCancelClick As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtSelectedMobileMake As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtLoyaltyMemberChecked As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCinEmailCopyAddress As System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents visPayerID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents visAuthID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents visCardType As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents visUserID As System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents btnPayNowClick As System.Web.UI.WebControls.Button      'This button allows the user to select the effect of pressing the Enter key.
    Protected WithEvents btnBackSeatsClick As System.Web.UI.WebControls.Button   'This button allows the user to select the effect of pressing the Enter key.
    Protected WithEvents btnCancelClick As System.Web.UI.WebControls.Button   'This button allows the user to select the effect of pressing the Enter key.
    Protected WithEvents btnBackTicketsClick As System.Web.UI.WebControls.Button   'This button allows the user to select the effect of pressing the Enter key.

    Const className As String = "visWebPaymentConfirm"

    Dim mobjOrder As Order
    Dim mblnUnexpectedErr As Boolean
    Dim mstrCurrentLang As String
    Dim mstrConfigUtilAppID As String = ""
    Dim mstrShowFieldsString As String = ""
    Dim mstrRequiredFieldsString As String = ""
    Dim mstrAutoPopulateFieldsString As String = ""
    Dim mstrRequireAcceptanceOfTerms As String
    Dim mstrEmail As String = ""
    Dim mstrCardName As String = ""
    Dim mstrCustPhone As String = ""
    Dim mblnSendSMSTickets As Boolean = False
    Dim mstrMobileMake As String = ""
    Dim mstrMobileModel As String = ""
    Dim mblnOrderChanged As Boolean = False
    Dim mblnOrderDeleted As Boolean = False
    Dim mblnCancelClicked As Boolean = False
    Dim mblnTermsChecked As Boolean = False
    Dim mintLoyaltyTimeout As Integer
    Dim mintLoyaltyTimeoutBuffer As Integer
    Dim mintLoyaltyConnTimeout As Integer
    Dim mstrAbsTimeLimit As String
    Dim mstrZipCode As String = ""
    Dim mblnLoyaltySignInChecked As Boolean = False
    Dim mstrLoyaltyCardNumber As String = ""
    Dim mstrLoyaltyMemberID As String = ""
    Dim mstrLoyaltyFullName As String = ""
    Dim mblnLoyaltyActive As Boolean
    Dim mblnShoppingCartMode As Boolean
    Dim mstrAddress1 As String = ""
    Dim mstrAddress2 As String = ""
    Dim mstrSuburb As String = ""
    Dim mstrCity As String = ""
    Dim mstrState As String = ""

    Private ReadOnly _configurationService As IConfigurationService = Kernel.Get(Of IConfigurationService)()

    Private ReadOnly _internetTicketingConfigurationService As IInternetTicketingConfigurationService =
                                              Kernel.Get(Of IInternetTicketingConfigurationService)()

    Private ReadOnly _concessionSaleSettings As IConcessionSaleSettings = Kernel.Get(Of IConcessionSaleSettings)()

    Private ReadOnly _loyaltyCommunicationSettings As ILoyaltyCommunicationSettings =
                                                    Kernel.Get(Of ILoyaltyCommunicationSettings)()

    Private ReadOnly _userLanguageService As IUserLanguageService = Kernel.Get(Of IUserLanguageService)()

    Private ReadOnly _languageRepository As IGetAllRepository(Of Vista.Connect.Language) = Kernel.Get(Of IGetAllRepository(Of Vista.Connect.Language))()

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim CheckOrderStateResult As Integer
        Dim blnTimeoutOccurred As Boolean

        Try
            Call InitClassLevelVariables()
            Call InitImages()

            Call InitLang()

            If Not (Me.IsPostBack) Then
                Call RefreshSessionID()
            End If

            Call GetOrder()

            If mobjOrder Is Nothing Then
                'Something has gone wrong. Unexpected error has occurred.
                mblnUnexpectedErr = True
                Exit Sub
            End If

            CheckOrderStateResult = CheckOrderState()

            If CheckOrderStateResult <> 0 Then
                'The order has been cancelled by the Web Client or cinema server
                Exit Sub
            End If

            If mblnOrderDeleted = True Or mblnOrderChanged = True Then
                'The order has been changed externally. Don't try count down as it generates
                'an error an therefore the error page opens instead of the order changed error
                Exit Sub
            End If

            Call ShowCardDetails()

            If txtPayClick.Value = "Yes" Then
                'The conditions are already set to display on the screen without the count down as the
                'user has clicked on the pay button and it is a postback so no need to count down
                txtPayClick.Value = "No"
            Else
                'Countdown and check if there is time left
                blnTimeoutOccurred = Not CountDown()
                If blnTimeoutOccurred Then
                    'No time is left. Order has expired.
                    Exit Sub
                End If
            End If

            If Not Me.IsPostBack Then
                Call CheckPrintAtHome()

                Call CheckIfSURL()
            End If

            Call InitOrderSummaryControl()

            Call InitLinks()

            If mblnLoyaltyActive = True Then
                Call LoadForLoyalty()
            End If

        Catch ex As Exception

            DataServices.ClientErrorMgr(-1, ex.Message.ToString, "visWebPaymentConfirm - Page_Load", mstrConfigUtilAppID)
            mblnUnexpectedErr = True

        Finally
            If mblnUnexpectedErr Then
                'Show the error page if an unexpected error has occured
                If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
                    Response.Redirect("visError.aspx?visLang=" & mstrCurrentLang)
                Else
                    Response.Redirect("visError.aspx")
                End If

            ElseIf blnTimeoutOccurred Then
                'Timeout has occurred. Redirect to the timeout page
                Dim timeoutUrl As String = TicketingUrls.GetTimeoutUrl(TimeoutPageModes.PaymentCountdownTimer,
                                                                       mstrCurrentLang <> "2")
                Response.Redirect(timeoutUrl, False)
                Context.ApplicationInstance.CompleteRequest()

            ElseIf mblnOrderChanged = True Then
                'Shopping cart must be cancelled so no order is displayed
                If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
                    Response.Redirect("visPaymentError.aspx?visLang=" & mstrCurrentLang)
                Else
                    Response.Redirect("visPaymentError.aspx")
                End If

            ElseIf mblnOrderDeleted = True And mblnCancelClicked = False Then
                'Order has been deleted
                If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
                    Response.Redirect("visError.aspx?AltMessage=OrderDeleted&visLang=" & mstrCurrentLang)
                Else
                    Response.Redirect("visError.aspx?AltMessage=OrderDeleted")
                End If

            ElseIf CheckOrderStateResult <> 0 And mblnShoppingCartMode = True Then
                'Something has been reported to the user. Usually something wrong with
                'a session and it has been removed from the shopping cart.
                Dim strURL As String = GetOrderSummaryURL(mstrCurrentLang, CType(CheckOrderStateResult, CartMessage))
                Response.Redirect(strURL)
            End If

        End Try

    End Sub

    Private Sub InitClassLevelVariables()

        'Initialise the application ID. This is normally hardcoded to VistaWebClient unless the 
        'same machine has multiple web sites running on it.
        Try
            mstrConfigUtilAppID = CStr(Nz(ConfigurationManager.AppSettings("WebClientAppID"), "VistaWebClient"))
        Catch ex As Exception
            mstrConfigUtilAppID = "VistaWebClient"
        End Try

        'This checks if we are using dual language mode
        Try
            If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
                'Dual language mode so check session for language choice
                mstrCurrentLang = Request("visLang")
                If mstrCurrentLang = "" Or mstrCurrentLang Is Nothing Or (mstrCurrentLang <> "1" And mstrCurrentLang <> "2") Then mstrCurrentLang = "1"
            Else
                'Not dual language so default to language 1
                mstrCurrentLang = "1"
            End If
        Catch ex As Exception
            'Default to language 1 if there is an error
            mstrCurrentLang = "1"
        End Try

        'Check if the terms and conditions must be accepted before teh user can buy tickets
        Try
            mstrRequireAcceptanceOfTerms = CStr(Nz(ConfigurationManager.AppSettings("RequireAcceptanceOfTerms"), "Y"))
        Catch ex As Exception
            mstrRequireAcceptanceOfTerms = "Y"
        End Try

        mblnLoyaltyActive = _configurationService.HasLoyaltyIntegration

        mstrAbsTimeLimit = CStr(_internetTicketingConfigurationService.OrderTimeLimitInSeconds)
        mintLoyaltyTimeout = visConfigSettings.LoyaltyTimeout()
        Try
            mintLoyaltyTimeoutBuffer = CInt(Nz(ConfigurationManager.AppSettings("LoyaltyTimeoutBuffer"), 60))
        Catch ex As Exception
            mintLoyaltyTimeoutBuffer = 60
        End Try
        mintLoyaltyConnTimeout = _loyaltyCommunicationSettings.LoyaltyConnectionTimeoutInSeconds

        mblnShoppingCartMode = visConfigSettings.EnableShoppingCart()

        visPayerID.Value = CStr(Nz(Request("visPayerID"), ""))
        visAuthID.Value = CStr(Nz(Request("visAuthID"), ""))
        visCardType.Value = CStr(Nz(Request("visCardType"), ""))
        visUserID.Value = CStr(Nz(Request("visUserID"), ""))

    End Sub

    Private Sub InitLang()

        Me.Page.Header.Title = ReadText("visCommon", mstrCurrentLang, "WebSiteTitle")

        lblAbovePayDetail.Text = ReadText(className, mstrCurrentLang, "lblAbovePayDetail")
        lblPaymentWarning.Text = ReadText(className, mstrCurrentLang, "lblPaymentWarning")
        lblVerify.Text = ReadText(className, mstrCurrentLang, "lblVerify")
        lblBackOptions.Text = ReadText(className, mstrCurrentLang, "lblBackOptions")

    End Sub

    Private Sub InitImages()

        If CDbl(mstrCurrentLang) = 2 Then
            ibtnCancel.ImageUrl = "Images/Lang2/cancel.gif"
        Else
            ibtnCancel.ImageUrl = "Images/cancel.gif"
        End If

    End Sub

    Private Sub InitLinks()

        Dim blnSessionAllocatedSeating As Boolean
        Dim blnOneSessionOnly As Boolean = False

        If mblnShoppingCartMode Then
            lblBackOptions.Visible = False
            rowSingleSessionNavButtons.Visible = False
        Else
            ibtnCancel.Attributes.Add("OnClick", "DisableButtons(this,'btnCancelClick');")

            If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
                lnkChangeTickets.HRef = "visSelectTickets.aspx?visLang=" & mstrCurrentLang
                lnkChangeSeats.HRef = "visSelectSeats.aspx?visLang=" & mstrCurrentLang
                lnkChangeConcessions.HRef = "visSelectConcessions.aspx?visLang=" & mstrCurrentLang
                lnkCancelOrder.HRef = ConfigurationManager.AppSettings("SessionsURL") & "?visLang=" & mstrCurrentLang
            Else
                lnkChangeTickets.HRef = "visSelectTickets.aspx"
                lnkChangeSeats.HRef = "visSelectSeats.aspx"
                lnkChangeConcessions.HRef = "visSelectConcessions.aspx"
                lnkCancelOrder.HRef = ConfigurationManager.AppSettings("SessionsURL")
            End If

            If (CDbl(mstrCurrentLang) = 2) Then
                imgChangeTickets.Src = "Images/Lang2/ChangeTickets.gif"
                imgCancelOrder.Src = "Images/Lang2/cancel.gif"
                imgChangeConcessions.Src = "Images/Lang2/SelectConcessions.gif"
                imgChangeSeats.Src = "Images/Lang2/ChangeSeats.gif"
            Else
                imgChangeTickets.Src = "Images/ChangeTickets.gif"
                imgCancelOrder.Src = "Images/cancel.gif"
                imgChangeConcessions.Src = "Images/SelectConcessions.gif"
                imgChangeSeats.Src = "Images/ChangeSeats.gif"
            End If

            If mobjOrder IsNot Nothing And Not Me.IsPostBack Then
                Dim sessionInfo As Object = mobjOrder.Sessions.Session(CInt(mobjOrder.CurrentSessionID))
                blnSessionAllocatedSeating = CBool(sessionInfo.AllocatedSeating)
                For Each tkt As Ticket In sessionInfo.Tickets
                    If tkt.IsSeatAllocationOn Then
                        blnOneSessionOnly = True
                        Exit For
                    End If
                Next
                'If the session is not Allocated seating then there is no seat selection option
                If Not blnSessionAllocatedSeating Or _internetTicketingConfigurationService.EnableManualSeatSelection _
                                                  Or Not blnOneSessionOnly Then
                    lnkChangeSeats.Visible = False
                    imgChangeSeats.Visible = False
                End If
            End If

            'Hide the concession change button if concession sale menu is unavailable, because there won't be any
            'concessions in the order
            If Not _concessionSaleSettings.AllowConcessionSales Then
                lnkChangeConcessions.Visible = False
            End If
        End If
    End Sub

    Private Function CheckOrderState() As Integer

        Dim blnOrderSave As Boolean
        Dim strMessage As String
        Dim blnNeedsPointsForRewards As Boolean
        Dim list As New List(Of Integer)
        Try

            If mblnShoppingCartMode Then
                If Not (mobjOrder Is Nothing) Then
                    If mobjOrder.CinemaID <> "" Then
                        If mobjOrder.PaymentStarted Then
                            Return CInt(CartMessage.PaymentStarted)
                        ElseIf DateAdd(DateInterval.Second, visConfigSettings.TimeLimit(), mobjOrder.LastUpdated) < Now Then
                            If Not (CancelOrder()) Then
                                mblnUnexpectedErr = True
                                Return CInt(CartMessage.UnexpectedError) 'Redirects to Unexpected error screen
                            End If
                            Return CInt(CartMessage.OrderExpired) 'Redirects back to order summary with message "order timed out"
                        ElseIf Not (CheckOrderForChanges()) Then
                            Return CInt(CartMessage.OrderChanged)
                        Else
                            Dim sess As Vista.Connect.WebClient.Session
                            For intc As Integer = mobjOrder.Sessions.Count - 1 To 0 Step -1
                                sess = mobjOrder.Sessions.Item(intc)
                                If sess.SessionTime < DateAdd(DateInterval.Minute, sess.ServerOffsetInMins, Now) Then
                                    'The session time has passed for one of the sessions, delete the session
                                    Call mobjOrder.CancelSession(sess.SessionId, False, strMessage)
                                    list.Add(sess.SessionId)

                                    If mobjOrder.Sessions.Count = 0 Then
                                        'If it was the last session then delete the order
                                        If Not (CancelOrder()) Then
                                            mblnUnexpectedErr = True
                                            Return CInt(CartMessage.UnexpectedError) 'Redirects to Unexpected error screen
                                        End If
                                        Return CInt(CartMessage.OrderTimedOut) 'Redirects back to order summary with message "order timed out"
                                    End If
                                    blnOrderSave = True

                                Else
                                    'Check for loyalty tickets but the member not logged in
                                    For Each ticket As Ticket In sess.Tickets
                                        If mobjOrder.LoyaltyMemberData Is Nothing And (ticket.IsLoyaltyTicket Or ticket.IsLoyaltyRewardTicket) Then
                                            blnNeedsPointsForRewards = True
                                        End If
                                    Next
                                End If
                            Next
                            For Each cancelledSessionId As Integer In list
                                For intc As Integer = mobjOrder.Concessions.Count - 1 To 0 Step -1
                                    Dim conc As Concession = mobjOrder.Concessions.Item(intc)
                                    If conc.SessionID = cancelledSessionId Then
                                        'The session has been cancelled, so remove its concessions
                                        mobjOrder.Concessions.RemoveAt(intc)
                                    End If
                                Next
                            Next
                            If blnOrderSave Then
                                If Not mobjOrder.PersistOrder(strMessage) Then
                                    mblnUnexpectedErr = True
                                    Return CInt(CartMessage.UnexpectedError) 'Redirects to Unexpected error screen
                                End If
                            End If
                            If blnNeedsPointsForRewards Then
                                'This ensures payments are not able to continue 
                                'Loyalty tickets require the user to sign into loyalty in order to make payments
                                Return CInt(CartMessage.CheckPointsBalance)
                            End If
                        End If
                    Else
                        'It has been detected that the order has been cancelled or expired
                        Return CInt(CartMessage.OrderExpired) 'Redirects back to order summary with message "order timed out"
                    End If
                End If
            Else
                If Not (mobjOrder Is Nothing) Then
                    'This is used only when shopping cart is FALSE or if the order expired
                    If mobjOrder.CinemaID <> "" Then
                        If Not (CheckOrderForChanges()) Then
                            mblnOrderChanged = True
                        End If
                    Else
                        'It has been detected that the order has been cancelled or expired
                        mblnOrderDeleted = True

                        If txtCancelClick.Value = "Yes" Then
                            'Reset this session variable back to NO
                            txtCancelClick.Value = "No"
                            mblnCancelClicked = True
                        End If
                    End If
                Else
                    mblnOrderDeleted = True
                    'The order object does not exist

                    If txtCancelClick.Value = "Yes" Then
                        'Reset this session variable back to NO
                        txtCancelClick.Value = "No"
                        mblnCancelClicked = True
                    End If
                End If
                'Return 0 and defer an update to the order until the user is ready to move to the upgrade or payment pages
                Return 0
            End If
        Catch ex As Exception
            mblnUnexpectedErr = True
            Return CInt(CartMessage.UnexpectedError) 'Redirects to Unexpected error screen
        End Try

        'Set return value to zero to indicate that everything worked ok
        Return 0

    End Function

    Private Function CheckOrderForChanges() As Boolean

        'Check if order has values
        Dim lastSave As DateTime
        Dim saveTime As DateTime

        Try
            Dim savedTime As String = txtDateOrderChanged.Value
            If IsDate(savedTime) = True Then
                saveTime = CDate(savedTime)
                lastSave = mobjOrder.LastUpdated
                If DateDiff(DateInterval.Second, lastSave, saveTime) < 0 Then
                    'Can set this value incase something goes wrong
                    txtDateOrderChanged.Value = CStr(lastSave)
                    Return False
                Else
                    Return True
                End If
            Else
                'First time on screen so set the date to the order save date
                txtDateOrderChanged.Value = CStr(mobjOrder.LastUpdated)
                Return True
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Sub RefreshSessionID()

        Dim strUserID As String = ""
        Dim strLoyaltyID As String = ""
        Dim strErrMessage As String = ""

        If CStr(Nz(visUserID.Value, "")) = "" OrElse visUserID.Value <> GetUserIDFromCookie() Then
            'Get the UserID from a cookie (if there is one set); a UserID passed back that is not this visitor's own is not used.
            strUserID = GetUserIDFromCookie()
        Else
            'Use the UserID from the form form (passed back from iPayDirect).
            strUserID = visUserID.Value
            Call SetUserSessionID(strUserID, Context)
        End If

        strLoyaltyID = Order.GetLoyaltyBrowserSession(strUserID, GetDBAppId(), GetConnectString(), strErrMessage)

        If strLoyaltyID <> "" Then
            Call SetUserLoyaltyID(strLoyaltyID, Context)
        End If


    End Sub
    Private Function GetOrder() As Boolean

        Dim strUserSessionID As String
        Dim strErrMsg As String
        Dim blnError As Boolean
        Dim blnOK As Boolean

        Try
            strUserSessionID = visUtilities.GetUserSessionID(Context)

            If Trim(strUserSessionID) = "" Then
                Call DataServices.ClientErrorMgr(-1, "Customer ID cannot be resolved, therefore could not make an order for this customer as could not uniquely identify them. This should not happen, potentially someone trying to hack the site, so catch here.", "visWebPaymentConfirm - GetOrder", mstrConfigUtilAppID)
                blnError = True
                Exit Try
            End If

            mobjOrder = visUtilities.GetOrder(strUserSessionID, strErrMsg)

            If mobjOrder Is Nothing Or strErrMsg <> "OK" Then
                Call DataServices.ClientErrorMgr(-1, "Could not get order. Maybe a problem connecting to or querying the VISTAIT database.", "visWebPaymentConfirm - GetOrder", mstrConfigUtilAppID)
                blnError = True
                Exit Try
            End If

        Catch ex As Exception
            Call DataServices.ClientErrorMgr(-1, ex.Message.ToString, "visWebPaymentConfirm - GetOrder", mstrConfigUtilAppID)
            blnError = True
        Finally
            If blnError Then
                blnOK = False
            Else
                blnOK = True
            End If
        End Try

        Return blnOK

    End Function

    Private Function CountDown() As Boolean

        If GetOrder() = False Then
            Return False
        End If
        Dim strErrMsg As String = Nothing
        mobjOrder.TransContinue(strErrMsg)
        'UpdateOrderChangeCheck will update the date in the txtDateOrderChanged field, but this gets called when the user selects
        'a ticket, seat or concession, so what happens here is that the call below forces the date in txtDateOrderChanged to equal the latest date.  
        'Whatever else happens, we haven't changed the order so this should be the latest date re DB and local order objects 
        'we won't pick up that the order has changed on future postbacks, unless someone else changes something in the meantime.  Making 
        'sure that the date in txtDateOrderChanged is the most recent date is paramount here, as we do not want to inadvertantly mark the
        'order as changed when everything is running as normal as this could prevent the user from paying.  It is worth noting that at 
        'this point in the flow, the user cannot change the order, so whatever the order is at this point is what will get booked.

        txtDateOrderChanged.Value = CStr(mobjOrder.LastUpdated)

        Dim tmrOrderTimeTracker As New InternetTicketing.Domain.OrderTimeTracker() With
            {.StartTime = mobjOrder.LastUpdated, .TimeLimit = visConfigSettings.TimeLimit()}

        countdownTimer.OrderTimeTracker = tmrOrderTimeTracker
        countdownTimer.TimeoutUrl = TicketingUrls.GetTimeoutUrl(TimeoutPageModes.PaymentCountdownTimer,
                                                                mstrCurrentLang <> "2")

        If Not tmrOrderTimeTracker.HasTimeLeft OrElse mblnUnexpectedErr Then
            Return False
        Else
            Return True
        End If

    End Function

    Private Sub ShowCardDetails()

        Dim objDataServices As DataServices

        Dim tbl As Table
        Dim row1 As TableRow
        Dim cell1 As TableCell
        Dim lbl As Label
        Dim txt1 As TextBox
        Dim chk As CheckBox
        Dim strField As String
        Dim strName As String
        Dim blnEmailDisplayed As Boolean
        Dim arrShowFields() As String
        Dim arrPopulateFields() As String
        Dim nCount As Integer

        objDataServices = GetDataServices()

        Const MOBILE_LIST_TYPE_MODEL = "MobileModel"
        Const MOBILE_LIST_TYPE_LIST = "MobileList"
        Const MOBILE_LIST_TYPE_MAKE = "MobileMake"

        Dim attributes As New Hashtable()
        blnEmailDisplayed = False

        Try
            mstrShowFieldsString = visConfigSettings.ParsePaymentField("ShowIfNotForceUnpaid")
            mstrRequiredFieldsString = visConfigSettings.ParsePaymentField("RequiredIfNotForceUnpaid")

            'Calculate the fields that are allowed to be auto-populated from the web config. I.e. whether there is
            'a lookup table telling us where to look for the value.
            Try
                mstrAutoPopulateFieldsString = CStr(UCase(Nz(ConfigurationManager.AppSettings("PaymentFieldsAutoPopulate"), "")))
            Catch ex As Exception
                mstrAutoPopulateFieldsString = ""
            End Try

            tbl = tblExtraCardDetails

            arrShowFields = mstrShowFieldsString.Split(Chr(59))
            arrPopulateFields = mstrAutoPopulateFieldsString.Split(Chr(59))

            For nCount = 0 To arrShowFields.Length - 1

                If blnEmailDisplayed = False And (InStr(arrShowFields(nCount), "EMAIL") > 0 Or _
                                                  (User.Identity.Name <> "" And visConfigSettings.WebsiteMembershipActive())) Then

                    row1 = New TableRow
                    With row1
                        .CssClass = "PaymentDetailsRow"
                        'Start with a cell as a spacer...
                        cell1 = New TableCell
                        cell1.ColumnSpan = 1
                        .Cells.Add(cell1)

                        'Add a cell containing a label
                        cell1 = New TableCell
                        cell1.ColumnSpan = 1
                        lbl = New Label
                        lbl.ID = "lblEmail"
                        lbl.CssClass = "PaymentDetailsSubHeader"
                        lbl.Text = ReadText(className, mstrCurrentLang, "lblEmail")
                        cell1.Controls.Add(lbl)
                        .Cells.Add(cell1)

                        'Skip a column
                        'Spacer cell
                        cell1 = New TableCell
                        cell1.ColumnSpan = 2
                        .Cells.Add(cell1)

                        'Add a textbox...
                        cell1 = New TableCell
                        cell1.ColumnSpan = 1
                        .Cells.Add(cell1)
                        txt1 = New TextBox
                        txt1.ID = "txtEmail"
                        txt1.EnableViewState = True
                        txt1.AutoPostBack = False
                        txt1.TextMode = TextBoxMode.SingleLine
                        txt1.CssClass = "PaymentDetailsTextBox"
                        txt1.TabIndex = 1
                        Try
                            txt1.MaxLength = CInt(ConfigurationManager.AppSettings("EmailFieldLength"))
                        Catch ex As Exception
                            txt1.MaxLength = 60
                        End Try
                        If Nz(Request("visEmail"), "") <> "" Then
                            txt1.Text = Request("visEmail") 'Retrieve from query string..
                        End If
                        'Auto-populate from a known location, e.g. Loyalty Data.
                        If mobjOrder.LoyaltyMemberData IsNot Nothing And Array.IndexOf(arrPopulateFields, "EMAIL") > -1 Then
                            txt1.Text = mobjOrder.LoyaltyMemberData.Email
                        ElseIf User.Identity.Name <> "" And visConfigSettings.WebsiteMembershipActive() Then
                            txt1.Text = User.Identity.Name
                        End If

                        If visConfigSettings.LockEmailForMemberBookingReference() And txt1.Text <> "" Then
                            txt1.ReadOnly = True
                            txt1.CssClass = "TextBoxDisabled"
                        End If

                        cell1.Controls.Add(txt1)
                        .Cells.Add(cell1)

                        'Spacer cell
                        cell1 = New TableCell
                        cell1.ColumnSpan = 1
                        .Cells.Add(cell1)
                    End With

                    tbl.Rows.Add(row1)
                    blnEmailDisplayed = True

                ElseIf InStr(arrShowFields(nCount), "PHONE") > 0 Then
                    row1 = New TableRow
                    With row1
                        .CssClass = "PaymentDetailsRow"
                        'Start with a cell as a spacer...
                        cell1 = New TableCell
                        cell1.ColumnSpan = 1
                        .Cells.Add(cell1)

                        'Add a cell containing a label
                        cell1 = New TableCell
                        cell1.ColumnSpan = 1
                        lbl = New Label
                        lbl.ID = "lblCustPhone"
                        lbl.CssClass = "PaymentDetailsSubHeader"
                        lbl.Text = ReadText(className, mstrCurrentLang, "lblCustPhone")
                        cell1.Controls.Add(lbl)
                        .Cells.Add(cell1)

                        'Skip a column
                        'Spacer cell
                        cell1 = New TableCell
                        cell1.ColumnSpan = 2
                        .Cells.Add(cell1)

                        'Add a textbox...
                        cell1 = New TableCell
                        cell1.ColumnSpan = 1
                        .Cells.Add(cell1)
                        txt1 = New TextBox
                        txt1.ID = "txtCustPhone"
                        txt1.EnableViewState = True
                        txt1.AutoPostBack = False
                        txt1.TextMode = TextBoxMode.SingleLine
                        txt1.CssClass = "PaymentDetailsTextBox"
                        txt1.TabIndex = 1
                        Try
                            txt1.MaxLength = CInt(ConfigurationManager.AppSettings("PhoneFieldLength"))
                        Catch ex As Exception
                            txt1.MaxLength = 30
                        End Try

                        If Nz(Request("visPhone"), "") <> "" Then
                            'Take from query string
                            txt1.Text = Request("visPhone")
                        Else
                            strField = Nz(ConfigurationManager.AppSettings("PhoneFieldAutoPopulate"), "").ToString.ToUpper
                            If strField = "HOME" Then
                                'Auto-populate from the loyalty home phone number.
                                If mobjOrder.LoyaltyMemberData IsNot Nothing And Array.IndexOf(arrPopulateFields, "PHONE") > -1 Then
                                    txt1.Text = mobjOrder.LoyaltyMemberData.HomePhone
                                End If
                            ElseIf strField = "CELL" Then
                                'Auto-populate from the loyalty mobile phone number.
                                If mobjOrder.LoyaltyMemberData IsNot Nothing And Array.IndexOf(arrPopulateFields, "PHONE") > -1 Then
                                    txt1.Text = mobjOrder.LoyaltyMemberData.MobilePhone
                                End If
                            ElseIf strField = "FAX" Then
                                'Auto-populate from the loyalty fax number. 
                                If mobjOrder.LoyaltyMemberData IsNot Nothing And Array.IndexOf(arrPopulateFields, "PHONE") > -1 Then
                                    txt1.Text = mobjOrder.LoyaltyMemberData.FaxNumber
                                End If
                            End If

                        End If
                        cell1.Controls.Add(txt1)
                        .Cells.Add(cell1)

                        'Spacer cell
                        cell1 = New TableCell
                        cell1.ColumnSpan = 1
                        .Cells.Add(cell1)
                    End With

                    tbl.Rows.Add(row1)

                ElseIf (InStr(arrShowFields(nCount), "CARDNAME") > 0 Or InStr(arrShowFields(nCount), "CUSTNAME") > 0) Then

                    row1 = New TableRow
                    With row1
                        .CssClass = "PaymentDetailsRow"

                        'Start with a cell as a spacer...
                        cell1 = New TableCell
                        cell1.ColumnSpan = 1
                        .Cells.Add(cell1)

                        'Add a cell containing a label
                        cell1 = New TableCell
                        cell1.ColumnSpan = 1
                        lbl = New Label
                        lbl.ID = "lblCardName"
                        lbl.CssClass = "PaymentDetailsSubHeader"
                        lbl.Text = ReadText(className, mstrCurrentLang, "lblCustName")
                        cell1.Controls.Add(lbl)
                        .Cells.Add(cell1)

                        'Skip a column
                        'Spacer cell
                        cell1 = New TableCell
                        cell1.ColumnSpan = 2
                        .Cells.Add(cell1)

                        'Add a textbox...
                        cell1 = New TableCell
                        cell1.ColumnSpan = 1
                        .Cells.Add(cell1)
                        txt1 = New TextBox
                        txt1.ID = "txtCardName"
                        txt1.EnableViewState = True
                        txt1.AutoPostBack = False
                        txt1.TextMode = TextBoxMode.SingleLine
                        txt1.CssClass = "PaymentDetailsTextBox"
                        txt1.TabIndex = 1
                        Try
                            txt1.MaxLength = CInt(ConfigurationManager.AppSettings("CardNameFieldLength"))
                        Catch ex As Exception
                            txt1.MaxLength = 30
                        End Try

                        If Nz(Request("visName"), "") <> "" Then
                            'Retrieve from query string..
                            txt1.Text = Request("visName")
                        Else
                            'Auto-populate from Loyalty data.
                            If mobjOrder.LoyaltyMemberData IsNot Nothing And (Array.IndexOf(arrPopulateFields, "CARDNAME") > -1 Or Array.IndexOf(arrPopulateFields, "CUSTNAME") > -1) Then
                                strName = FormatPersonsName(mobjOrder.LoyaltyMemberData.FirstName, _
                                    mobjOrder.LoyaltyMemberData.MiddleName, _
                                    mobjOrder.LoyaltyMemberData.LastName)
                            End If
                            txt1.Text = strName
                            cell1.Controls.Add(txt1)
                            .Cells.Add(cell1)
                        End If

                        cell1.Controls.Add(txt1)
                        .Cells.Add(cell1)

                        'Spacer cell
                        cell1 = New TableCell
                        cell1.ColumnSpan = 1
                        .Cells.Add(cell1)
                    End With

                    tbl.Rows.Add(row1)

                Else
                    'Ignore the Card number, Card expiry and Card Type fields for the external card entry.
                    If ((InStr(arrShowFields(nCount), "CARDNUM") <= 0) AndAlso
                        (InStr(arrShowFields(nCount), "CARDEXPIRY") <= 0) AndAlso
                        (InStr(arrShowFields(nCount), "CARDTYPE") <= 0) AndAlso
                        (InStr(arrShowFields(nCount), "CARDCVC") <= 0) AndAlso
                        (InStr(arrShowFields(nCount), "CARDISSUENUM") <= 0) AndAlso
                        (InStr(arrShowFields(nCount), "CARDVALIDFROM") <= 0)) Then

                        If InStr(arrShowFields(nCount), "ADDRESS1") > 0 Then
                            row1 = New TableRow
                            With row1
                                .CssClass = "PaymentDetailsRow"
                                'Start with a cell as a spacer...
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)

                                'Add a cell containing a label
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                lbl = New Label
                                lbl.ID = "lblAddress1"
                                lbl.CssClass = "PaymentDetailsSubHeader"
                                lbl.Text = ReadText(className, mstrCurrentLang, "lblAddress1")
                                cell1.Controls.Add(lbl)
                                .Cells.Add(cell1)

                                'Skip a column
                                'Spacer cell
                                cell1 = New TableCell
                                cell1.ColumnSpan = 2
                                .Cells.Add(cell1)

                                'Add a textbox...
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)
                                txt1 = New TextBox
                                txt1.ID = "txtAddress1"
                                txt1.EnableViewState = True
                                txt1.AutoPostBack = False
                                txt1.TextMode = TextBoxMode.SingleLine
                                txt1.CssClass = "PaymentDetailsTextBox"
                                txt1.TabIndex = 1
                                Try
                                    txt1.MaxLength = CInt(ConfigurationManager.AppSettings("Address1FieldLength"))
                                Catch ex As Exception
                                    txt1.MaxLength = 80
                                End Try

                                If mobjOrder.LoyaltyMemberData IsNot Nothing And Array.IndexOf(arrPopulateFields, "ADDRESS1") > -1 Then
                                    'Auto-populate from Loyalty data.
                                    txt1.Text = mobjOrder.LoyaltyMemberData.Address1
                                End If

                                cell1.Controls.Add(txt1)
                                .Cells.Add(cell1)

                                'Spacer cell
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)
                            End With

                            tbl.Rows.Add(row1)

                        ElseIf InStr(arrShowFields(nCount), "ADDRESS2") > 0 Then

                            row1 = New TableRow
                            With row1
                                .CssClass = "PaymentDetailsRow"
                                'Start with a cell as a spacer...
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)

                                'Add a cell containing a label
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                lbl = New Label
                                lbl.ID = "lblAddress2"
                                lbl.CssClass = "PaymentDetailsSubHeader"
                                lbl.Text = ReadText(className, mstrCurrentLang, "lblAddress2")
                                cell1.Controls.Add(lbl)
                                .Cells.Add(cell1)

                                'Skip a column
                                'Spacer cell
                                cell1 = New TableCell
                                cell1.ColumnSpan = 2
                                .Cells.Add(cell1)

                                'Add a textbox...
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)
                                txt1 = New TextBox
                                txt1.ID = "txtAddress2"
                                txt1.EnableViewState = True
                                txt1.AutoPostBack = False
                                txt1.TextMode = TextBoxMode.SingleLine
                                txt1.CssClass = "PaymentDetailsTextBox"
                                txt1.TabIndex = 1
                                Try
                                    txt1.MaxLength = CInt(ConfigurationManager.AppSettings("Address2FieldLength"))
                                Catch ex As Exception
                                    txt1.MaxLength = 80
                                End Try

                                If mobjOrder.LoyaltyMemberData IsNot Nothing And Array.IndexOf(arrPopulateFields, "ADDRESS2") > -1 Then
                                    'Auto-populate from Loyalty Data.
                                    txt1.Text = mobjOrder.LoyaltyMemberData.Address2
                                End If

                                cell1.Controls.Add(txt1)
                                .Cells.Add(cell1)

                                'Spacer cell
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)
                            End With

                            tbl.Rows.Add(row1)

                        ElseIf InStr(arrShowFields(nCount), "SUBURB") > 0 Then

                            row1 = New TableRow
                            With row1
                                .CssClass = "PaymentDetailsRow"
                                'Start with a cell as a spacer...
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)

                                'Add a cell containing a label
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                lbl = New Label
                                lbl.ID = "lblSuburb"
                                lbl.CssClass = "PaymentDetailsSubHeader"
                                lbl.Text = ReadText(className, mstrCurrentLang, "lblSuburb")
                                cell1.Controls.Add(lbl)
                                .Cells.Add(cell1)

                                'Skip a column
                                'Spacer cell
                                cell1 = New TableCell
                                cell1.ColumnSpan = 2
                                .Cells.Add(cell1)

                                'Add a textbox...
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)
                                txt1 = New TextBox
                                txt1.ID = "txtSuburb"
                                txt1.EnableViewState = True
                                txt1.AutoPostBack = False
                                txt1.TextMode = TextBoxMode.SingleLine
                                txt1.CssClass = "PaymentDetailsTextBox"
                                txt1.TabIndex = 1
                                Try
                                    txt1.MaxLength = CInt(ConfigurationManager.AppSettings("SuburbFieldLength"))
                                Catch ex As Exception
                                    txt1.MaxLength = 50
                                End Try

                                If mobjOrder.LoyaltyMemberData IsNot Nothing And Array.IndexOf(arrPopulateFields, "SUBURB") > -1 Then
                                    'Auto-populate from Loyalty data
                                    txt1.Text = mobjOrder.LoyaltyMemberData.Suburb
                                End If

                                cell1.Controls.Add(txt1)
                                .Cells.Add(cell1)

                                'Spacer cell
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)
                            End With

                            tbl.Rows.Add(row1)

                        ElseIf InStr(arrShowFields(nCount), "ZIPCODE") > 0 Then
                            row1 = New TableRow
                            With row1
                                .CssClass = "PaymentDetailsRow"
                                'Start with a cell as a spacer...
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)

                                'Add a cell containing a label
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                lbl = New Label
                                lbl.ID = "lblZipCode"
                                lbl.CssClass = "PaymentDetailsSubHeader"
                                lbl.Text = ReadText(className, mstrCurrentLang, "lblZipCode")
                                cell1.Controls.Add(lbl)
                                .Cells.Add(cell1)

                                'Skip a column
                                'Spacer cell
                                cell1 = New TableCell
                                cell1.ColumnSpan = 2
                                .Cells.Add(cell1)

                                'Add a textbox...
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)
                                txt1 = New TextBox
                                txt1.ID = "txtZipCode"
                                txt1.EnableViewState = True
                                txt1.AutoPostBack = False
                                txt1.TextMode = TextBoxMode.SingleLine
                                txt1.CssClass = "PaymentDetailsTextBox"
                                txt1.TabIndex = 1
                                Try
                                    'Check if maximum zip code length is specified
                                    'If not, set it to default
                                    txt1.MaxLength = CInt(ConfigurationManager.AppSettings("ZipCodeFieldLength"))
                                    If txt1.MaxLength <= 0 Then
                                        txt1.MaxLength = 20
                                    End If
                                Catch ex As Exception
                                    txt1.MaxLength = 20
                                End Try

                                'This to enable Loyalty join screen zip code prepopulation. This can change
                                'for International as well as national zip codes for other locations.
                                If Nz(Request("visZipCode"), "") <> "" AndAlso
                                   IsNumeric(Request("visZipCode")) = True Then
                                    txt1.Text = Request("visZipCode")
                                Else
                                    'Auto-populate the zip code from Loyalty data.
                                    If mobjOrder.LoyaltyMemberData IsNot Nothing And Array.IndexOf(arrPopulateFields, "ZIPCODE") > -1 Then
                                        txt1.Text = mobjOrder.LoyaltyMemberData.ZipCode
                                    End If
                                End If
                                'Disallow text chars. Note IsNumeric() does not give accurate results 
                                'e.g. "3000F" is considered numeric.
                                txt1.Attributes.Add("OnKeyUp", "CheckNumeric(this);")

                                cell1.Controls.Add(txt1)
                                .Cells.Add(cell1)

                                'Spacer cell
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)
                            End With

                            tbl.Rows.Add(row1)


                        ElseIf InStr(arrShowFields(nCount), "CITY") > 0 Then

                            row1 = New TableRow
                            With row1
                                .CssClass = "PaymentDetailsRow"
                                'Start with a cell as a spacer...
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)

                                'Add a cell containing a label
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                lbl = New Label
                                lbl.ID = "lblCity"
                                lbl.CssClass = "PaymentDetailsSubHeader"
                                lbl.Text = ReadText(className, mstrCurrentLang, "lblCity")
                                cell1.Controls.Add(lbl)
                                .Cells.Add(cell1)

                                'Skip a column
                                'Spacer cell
                                cell1 = New TableCell
                                cell1.ColumnSpan = 2
                                .Cells.Add(cell1)

                                'Add a textbox...
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)
                                txt1 = New TextBox
                                txt1.ID = "txtCity"
                                txt1.EnableViewState = True
                                txt1.AutoPostBack = False
                                txt1.TextMode = TextBoxMode.SingleLine
                                txt1.CssClass = "PaymentDetailsTextBox"
                                txt1.TabIndex = 1
                                Try
                                    txt1.MaxLength = CInt(ConfigurationManager.AppSettings("CityFieldLength"))
                                Catch ex As Exception
                                    txt1.MaxLength = 50
                                End Try

                                If mobjOrder.LoyaltyMemberData IsNot Nothing And Array.IndexOf(arrPopulateFields, "CITY") > -1 Then
                                    'Auto-populate from Loyalty Data.
                                    txt1.Text = mobjOrder.LoyaltyMemberData.City
                                End If

                                cell1.Controls.Add(txt1)
                                .Cells.Add(cell1)

                                'Spacer cell
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)
                            End With

                            tbl.Rows.Add(row1)

                        ElseIf InStr(arrShowFields(nCount), "STATE") > 0 Then

                            row1 = New TableRow
                            With row1
                                .CssClass = "PaymentDetailsRow"
                                'Start with a cell as a spacer...
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)

                                'Add a cell containing a label
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                lbl = New Label
                                lbl.ID = "lblState"
                                lbl.CssClass = "PaymentDetailsSubHeader"
                                lbl.Text = ReadText(className, mstrCurrentLang, "lblState")
                                cell1.Controls.Add(lbl)
                                .Cells.Add(cell1)

                                'Skip a column
                                'Spacer cell
                                cell1 = New TableCell
                                cell1.ColumnSpan = 2
                                .Cells.Add(cell1)

                                'Add a textbox...
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)
                                txt1 = New TextBox
                                txt1.ID = "txtState"
                                txt1.EnableViewState = True
                                txt1.AutoPostBack = False
                                txt1.TextMode = TextBoxMode.SingleLine
                                txt1.CssClass = "PaymentDetailsTextBox"
                                txt1.TabIndex = 1
                                Try
                                    txt1.MaxLength = CInt(ConfigurationManager.AppSettings("StateFieldLength"))
                                Catch ex As Exception
                                    txt1.MaxLength = 50
                                End Try

                                If mobjOrder.LoyaltyMemberData IsNot Nothing And Array.IndexOf(arrPopulateFields, "STATE") > -1 Then
                                    'Auto-populate from Loyalty data.
                                    txt1.Text = mobjOrder.LoyaltyMemberData.State
                                End If

                                cell1.Controls.Add(txt1)
                                .Cells.Add(cell1)

                                'Spacer cell
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)
                            End With

                            tbl.Rows.Add(row1)

                        ElseIf InStr(arrShowFields(nCount), "SMSCHECKBOX") > 0 Then

                            row1 = New TableRow
                            With row1
                                .CssClass = "PaymentDetailsRow"
                                'Start with a cell as a spacer...
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)

                                'Skip a column
                                'Spacer cell
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)

                                'Skip a column
                                'Spacer cell
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)

                                'Create space for the next two cells
                                cell1 = New TableCell
                                cell1.ColumnSpan = 2
                                chk = New CheckBox
                                chk.ID = "chkSendSMSTicket"
                                chk.TabIndex = 1
                                lbl = New Label
                                lbl.ID = "lblSendSMSTicket"
                                lbl.CssClass = "SendSMSTicket"
                                lbl.Text = ReadText(className, mstrCurrentLang, "lblSendSMSTicket")
                                cell1.Controls.Add(chk)
                                cell1.Controls.Add(lbl)
                                .Cells.Add(cell1)

                                'Spacer cell
                                cell1 = New TableCell
                                cell1.ColumnSpan = 1
                                .Cells.Add(cell1)
                            End With

                            tbl.Rows.Add(row1)

                        ElseIf InStr(arrShowFields(nCount), "MOBILEMAKE") > 0 Then

                            ShowMobileDetails(MOBILE_LIST_TYPE_MAKE)

                        ElseIf InStr(arrShowFields(nCount), "MOBILEMODEL") > 0 Then

                            ShowMobileDetails(MOBILE_LIST_TYPE_MODEL)

                        ElseIf InStr(arrShowFields(nCount), "MOBILELIST") > 0 Then

                            ShowMobileDetails(MOBILE_LIST_TYPE_LIST)

                        End If
                    End If
                End If

            Next

            If GetLoyaltyPurchaseSignInMethod() = "ONPAYMENT" And mobjOrder.LoyaltyMemberData Is Nothing And mblnLoyaltyActive = True Then

                'The logged in ui shows.
                row1 = New TableRow
                With row1
                    'Skip three columns
                    'Spacer cell
                    cell1 = New TableCell
                    cell1.ColumnSpan = 3
                    .Cells.Add(cell1)

                    cell1 = New TableCell
                    cell1.ColumnSpan = 2

                    chk = New CheckBox
                    chk.ID = "chkLoyalty"
                    chk.TabIndex = 1
                    chk.AutoPostBack = True
                    chk.Attributes.Add("onClick", "SaveLoyaltyCheckboxState();")
                    AddHandler chk.CheckedChanged, AddressOf chkLoyalty_CheckedChanged
                    lbl = New Label
                    lbl.ID = "lblLoyaltySignIn"
                    lbl.CssClass = "TermsAndConditions"
                    lbl.Text = ReadText(className, mstrCurrentLang, "lblLoyaltySignIn")

                    cell1.Controls.Add(chk)
                    cell1.Controls.Add(lbl)
                    .Cells.Add(cell1)

                    'Spacer cell
                    cell1 = New TableCell
                    cell1.ColumnSpan = 1
                    .Cells.Add(cell1)
                End With

                tbl.Rows.Add(row1)

                If LCase(txtLoyaltyMemberChecked.Value) = "true" Then
                    'Find if the email has been added for the style of members, assume
                    'if it has not been added, then add it.
                    If Not blnEmailDisplayed Then
                        row1 = New TableRow
                        With row1
                            .CssClass = "PaymentDetailsRow"
                            'Start with a cell as a spacer...
                            cell1 = New TableCell
                            cell1.ColumnSpan = 1
                            .Cells.Add(cell1)

                            'Add a cell containing a label
                            cell1 = New TableCell
                            cell1.ColumnSpan = 1
                            lbl = New Label
                            lbl.ID = "lblEmail"
                            lbl.CssClass = "PaymentDetailsSubHeader"
                            lbl.Text = ReadText(className, mstrCurrentLang, "lblEmail")
                            cell1.Controls.Add(lbl)
                            .Cells.Add(cell1)

                            'Skip a column
                            'Spacer cell
                            cell1 = New TableCell
                            cell1.ColumnSpan = 2
                            .Cells.Add(cell1)

                            'Add a textbox...
                            cell1 = New TableCell
                            cell1.ColumnSpan = 1
                            .Cells.Add(cell1)
                            txt1 = New TextBox
                            txt1.ID = "txtEmail"
                            txt1.EnableViewState = True
                            txt1.AutoPostBack = False
                            txt1.TextMode = TextBoxMode.SingleLine
                            txt1.CssClass = "PaymentDetailsTextBox"
                            txt1.TabIndex = 1
                            Try
                                txt1.MaxLength = CInt(ConfigurationManager.AppSettings("EmailFieldLength"))
                            Catch ex As Exception
                                txt1.MaxLength = 60
                            End Try

                            If Not User.Identity.Name.Equals("") Or Not User.Identity.Name = Nothing Then
                                txt1.Text = User.Identity.Name
                                txt1.ReadOnly = True
                                txt1.CssClass = "TextBoxDisabled"
                            End If
                            cell1.Controls.Add(txt1)
                            .Cells.Add(cell1)

                            'Spacer cell
                            cell1 = New TableCell
                            cell1.ColumnSpan = 1
                            .Cells.Add(cell1)
                        End With
                        tbl.Rows.Add(row1)
                    End If


                    row1 = New TableRow
                    With row1
                        .CssClass = "PaymentDetailsRow"
                        'Start with a cell as a spacer...
                        cell1 = New TableCell
                        cell1.ColumnSpan = 1
                        .Cells.Add(cell1)

                        'Add a cell containing a label
                        cell1 = New TableCell
                        cell1.ColumnSpan = 1
                        lbl = New Label
                        lbl.ID = "lblLoyaltyCardNumber"
                        lbl.CssClass = "PaymentDetailsSubHeader"
                        lbl.Text = ReadText(className, mstrCurrentLang, "lblLoyaltyCardNumber")
                        cell1.Controls.Add(lbl)
                        .Cells.Add(cell1)

                        'Skip a column
                        'Spacer cell
                        cell1 = New TableCell
                        cell1.ColumnSpan = 2
                        .Cells.Add(cell1)

                        'Add a textbox...
                        cell1 = New TableCell
                        cell1.ColumnSpan = 1
                        .Cells.Add(cell1)
                        txt1 = New TextBox
                        txt1.ID = "txtLoyaltyCardNumber"
                        txt1.EnableViewState = True
                        txt1.AutoPostBack = False
                        txt1.TextMode = TextBoxMode.SingleLine
                        txt1.CssClass = "PaymentDetailsTextBox"
                        txt1.TabIndex = 1
                        txt1.Attributes.Add("autocomplete", "off")
                        Try
                            txt1.MaxLength = CInt(ConfigurationManager.AppSettings("LoyaltyCardNumberFieldLength"))
                        Catch ex As Exception
                            txt1.MaxLength = 16
                        End Try

                        cell1.Controls.Add(txt1)
                        .Cells.Add(cell1)

                        'Spacer cell
                        cell1 = New TableCell
                        cell1.ColumnSpan = 1
                        .Cells.Add(cell1)
                    End With
                    tbl.Rows.Add(row1)
                End If


            End If

            'Display the Terms and Conditions checkbox
            If mstrRequireAcceptanceOfTerms = "Y" Then
                row1 = New TableRow
                With row1
                    'Skip three columns
                    'Spacer cell
                    cell1 = New TableCell
                    cell1.ColumnSpan = 3
                    .Cells.Add(cell1)

                    cell1 = New TableCell
                    cell1.ColumnSpan = 2

                    chk = New CheckBox
                    chk.ID = "chkTerms"
                    chk.TabIndex = 1
                    AddHandler chk.CheckedChanged, AddressOf chkTerms_CheckedChanged
                    lbl = New Label
                    lbl.ID = "lblTerms"
                    lbl.CssClass = "TermsAndConditions"
                    lbl.Text = ReadText(className, mstrCurrentLang, "lblTerms")

                    cell1.Controls.Add(chk)
                    cell1.Controls.Add(lbl)
                    .Cells.Add(cell1)

                    'Spacer cell
                    cell1 = New TableCell
                    cell1.ColumnSpan = 1
                    .Cells.Add(cell1)
                End With

                tbl.Rows.Add(row1)
            End If

            'Link to the terms and conditions.
            row1 = New TableRow
            With row1

                'Fill in 4 columns with blank space
                cell1 = New TableCell
                cell1.ColumnSpan = 4
                .Cells.Add(cell1)

                ' TERMS AND CONDITIONS
                cell1 = New TableCell
                cell1.ColumnSpan = 1

                Dim linkTC As New HyperLink
                linkTC.ID = "lnkTerms"
                linkTC.CssClass = "StandardLink"
                linkTC.TabIndex = 1
                linkTC.Text = ReadText(className, mstrCurrentLang, "lnkTerms")
                linkTC.NavigateUrl = BrowsingUrls.GetTermsAndConditionsUrl(mstrCurrentLang <> "2")

                cell1.Controls.Add(linkTC)
                .Cells.Add(cell1)

                'Fill in a column with blank space
                cell1 = New TableCell
                cell1.ColumnSpan = 1
                .Cells.Add(cell1)

            End With

            tbl.Rows.Add(row1)

            row1 = New TableRow
            row1.CssClass = "5PxHeighDONOTCHANGE"
            With row1
                'Fill in 6 columns with blank space
                cell1 = New TableCell
                cell1.ColumnSpan = 6
                .Cells.Add(cell1)
            End With
            tbl.Rows.Add(row1)

            row1 = New TableRow
            With row1
                'Fill in 4 columns with blank space
                cell1 = New TableCell
                cell1.ColumnSpan = 4
                .Cells.Add(cell1)

                ' PAY NOW BUTTON
                cell1 = New TableCell
                cell1.ColumnSpan = 1
                Dim ibtn As New ImageButton
                ibtn.ID = "ibtnPayNow"
                ibtn.TabIndex = 2
                ibtn.CssClass = "ImagePayNow"
                If CDbl(mstrCurrentLang) = 2 Then
                    ibtn.ImageUrl = "Images/Lang2/paynow.gif"
                Else
                    ibtn.ImageUrl = "Images/paynow.gif"
                End If

                ibtn.Attributes.Add("OnClick", "PClick(this);")
                cell1.Controls.Add(ibtn)
                .Cells.Add(cell1)

                'Fill in a column with blank space
                cell1 = New TableCell
                cell1.ColumnSpan = 1
                .Cells.Add(cell1)
            End With

            tbl.Rows.Add(row1)

            tbl = Nothing

        Catch

        Finally
            If objDataServices IsNot Nothing Then objDataServices.Dispose()
        End Try

    End Sub

    Private Sub ibtnPayNow_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)

        Dim objPaymentData() As PaymentData
        Dim drBankService As DataRow
        Dim ds As DataSet
        Dim objDataServices As DataServices
        Dim row As TableRow
        Dim ctl As Control
        Dim txt As WebControls.TextBox
        Dim drp As WebControls.DropDownList
        Dim chk As WebControls.CheckBox
        Dim strPayBank As String
        Dim strWebPayBankResults As String = ""
        Dim err As String = ""
        Dim strErrMessage As String
        Dim strWorkstation As String = ""
        Dim strMessageToLog As String = ""
        Dim strAppendCinID As String = ""
        Dim strAuthID As String
        Dim strLinkPageRef As String = ""
        Dim tmpStr() As String
        Dim strRetMessage As String
        Dim blnPaymentSuccess As Boolean
        Dim blnExternalPayment As Boolean
        Dim blnLoyaltyChecked As Boolean = False
        Dim blnSingleSignOn As Boolean
        Dim blnPaymentError As Boolean
        Dim blnPreAuthError As Boolean
        Dim blnCardedError As Boolean
        Dim intRetVal As Integer = 0
        Dim strOrderUserID As String
        Dim strCardName As String
        Dim strSessionID As String
        Dim strUserID As String
        Dim strTransNo As String
        Dim ldblTotalPrice As Decimal
        Dim strLoyaltyTransactionID As String = ""

        blnPaymentSuccess = True
        ldblTotalPrice = 0
        blnExternalPayment = False
        blnSingleSignOn = True

        Dim objPD As PaymentDataGiftCards = Nothing

        'Initialise the bookingID if necessary
        Dim strBookingID As String = ""

        objDataServices = GetDataServices()

        Try

            If mblnOrderChanged = True Then
                'Shopping cart must be cancelled so no order is displayed 
                Exit Sub
            End If

            'Check if the extra card details table exists. Only check if the button is visible.
            If tblExtraCardDetails.Visible Then
                'Pick up the extra values entered to be added to the Customer table
                For Each row In tblExtraCardDetails.Rows
                    txt = Nothing
                    drp = Nothing
                    chk = Nothing
                    If row.Cells.Count >= 4 Then
                        If row.Cells(3).HasControls Then
                            'Default cell for the input control
                            ctl = row.Cells(3).Controls(0)
                            If TypeOf ctl Is WebControls.TextBox Then
                                txt = CType(row.Cells(3).Controls(0), WebControls.TextBox)
                            ElseIf TypeOf ctl Is WebControls.DropDownList Then
                                drp = CType(row.Cells(3).Controls(0), WebControls.DropDownList)
                            ElseIf TypeOf ctl Is WebControls.CheckBox Then
                                chk = CType(row.Cells(3).Controls(0), WebControls.CheckBox)
                            End If
                        End If
                    End If

                    If txt IsNot Nothing Then
                        Select Case txt.ID
                            Case "txtEmail"
                                mstrEmail = txt.Text
                            Case "txtCustPhone"
                                mstrCustPhone = txt.Text
                            Case "txtCardName"
                                mstrCardName = txt.Text
                            Case "txtZipCode"
                                mstrZipCode = txt.Text
                            Case "txtAddress1"
                                mstrAddress1 = txt.Text
                            Case "txtAddress2"
                                mstrAddress2 = txt.Text
                            Case "txtSuburb"
                                mstrSuburb = txt.Text
                            Case "txtCity"
                                mstrCity = txt.Text
                            Case "txtState"
                                mstrState = txt.Text
                            Case "txtLoyaltyCardNumber"
                                mstrLoyaltyCardNumber = txt.Text
                        End Select
                    End If

                    If drp IsNot Nothing Then
                        Select Case drp.ID
                            Case "dropMobileMake"
                                mstrMobileMake = drp.SelectedItem.Value
                            Case "dropMobileModel"
                                mstrMobileModel = drp.SelectedItem.Value
                        End Select
                    End If

                    If chk IsNot Nothing Then
                        Select Case chk.ID
                            Case "chkSendSMSTicket"
                                mblnSendSMSTickets = chk.Checked
                            Case "chkLoyalty"
                                mblnLoyaltySignInChecked = chk.Checked
                        End Select
                    End If

                Next

            End If

            'Validate the entered values first before performing a checkout
            If ValidateDetails(err) = False Then
                'Reset the count down timer to show the countdown starting again
                CountDown()
                DisplayError("", err)
                Exit Sub
            End If

            'Don't proceed with the card charging if the details could not be validated

            If GetOrder() = False Then
                'There was a problem getting a reference to the order from TIS, so return an unexpected error. 
                'Note, that the session will not change in the customers browser, so until they clear their cookies/cache,
                'all subsequent attempts to load the payment page will fail with an error on the page_load (when it
                'tries to get a reference to their order, fails and thus returns the unexpected error page.
                mblnUnexpectedErr = True
                Exit Sub
            End If

            strWorkstation = ConfigurationManager.AppSettings("WorkstationName")
            If strWorkstation = "" Then strWorkstation = "WEBSERVER"

            'Get value from config to tell if there is to be a cinema ID appended to the workstation name, e.g. Web Client 12
            'This should be enough to uniquley identify who is places what bookings. If the customer ID is used as well,
            'the xml subs may fall over due to the size of the ID, so leaveing that out.

            strAppendCinID = ConfigurationManager.AppSettings("AppendCinemaIDForPayments")
            If strAppendCinID = "Y" Then strWorkstation = strWorkstation & " " & mobjOrder.CinemaID


            'These values do not matter as they are not used for the external payment.  The cardnumber
            'needs to be something valid as the SalesSrvr does a basic validation to check if the card is valid 
            'This means ensuring it is not blank and also correct length
            '
            objPD = New PaymentDataGiftCards
            objPD.CardExpiryMonth = Format(Today, "MM")
            objPD.CardExpiryYear = Format(Today, "yyyy")
            objPD.CardNumber = "EXTERNALPAYMENT"
            objPD.CardType = "EXTERNALPAYMENT"
            objPD.PaymentValueinCents = mobjOrder.OrderValueinCents
            objPD.CardValidFromMonth = ""
            objPD.CardValidFromYear = ""
            objPD.PaymentWSCode = strWorkstation
            objPD.HonourForceUnpaidFlag = False

            'adding zipcode to payment details
            'Only pass the zip code if it is not blank 
            If Not mstrZipCode Is Nothing And Not mstrZipCode = "" Then objPD.PaymentExtraParams.Add("zip_code", mstrZipCode)

            If mblnLoyaltyActive = True Then
                'Only add the user in Loyalty and set the identifiers if loyalty sign in is ONPAYMENT method and
                'the LoyaltyMember data does not exist and the Loyalty checkbox was ticked
                If GetLoyaltyPurchaseSignInMethod() = "ONPAYMENT" And mblnLoyaltySignInChecked = True Then
                    blnLoyaltyChecked = True
                    'Cannot add the loyalty details if the member is not logged in
                    If Not mstrLoyaltyMemberID = "" Then
                        objPD.PaymentExtraParams("LOYALTY_MEMBERID") = mstrLoyaltyMemberID
                        mobjOrder.CustomerMemberCode = mstrLoyaltyMemberID
                    End If
                    If Not mstrLoyaltyFullName = "" Then objPD.PaymentExtraParams("LOYALTY_MEMBERNAME") = mstrLoyaltyFullName
                    If Not mstrLoyaltyCardNumber = "" Then objPD.PaymentExtraParams("LOYALTY_MEMBERCARD") = mstrLoyaltyCardNumber
                Else
                    If Not (mobjOrder.LoyaltyMemberData Is Nothing) Then
                        mobjOrder.CustomerMemberCode = mobjOrder.LoyaltyMemberData.MemberID
                    End If
                End If
                'Update the progressive host in the DB. This is a workaround to get the member ID out to the SalesSrvr
                If Not mobjOrder.CustomerMemberCode = "" Then mobjOrder.PersistOrder(strErrMessage)
            End If

            'Add customer email to the system extended field if available to be later passed to the card object/barcode domain
            'folder


            If Not mstrEmail Is Nothing And Not mstrEmail = "" Then objPD.PaymentExtraParams.Add("CUST_EMAIL", mstrEmail)

            Dim ietfTag As String
            Dim language As String = If(_userLanguageService.IsPrimaryLang(),
                                _configurationService.
                                    PrimaryDataLanguage,
                                _configurationService.
                                    AlternateDataLanguage)
            Dim userLanguage As Vista.Connect.Language = _languageRepository.GetAll.FirstOrDefault(Function(l) l.FileName = language)
            ietfTag = If(userLanguage IsNot Nothing, userLanguage.IETFTag, "").ToString()

            mobjOrder.CustomerEmail = mstrEmail
            mobjOrder.CustomerPhone = mstrCustPhone
            mobjOrder.CustomerZipCode = mstrZipCode
            mobjOrder.CustomerAddress1 = mstrAddress1
            mobjOrder.CustomerAddress2 = mstrAddress2
            mobjOrder.CustomerSuburb = mstrSuburb
            mobjOrder.CustomerCity = mstrCity
            mobjOrder.CustomerState = mstrState
            strCardName = mstrCardName

            'We need to send in the DD from here...
            strErrMessage = ""
            Try
                ds = objDataServices.GetPayTypeBankService(CStr(Nz(visCardType.Value, "")), mobjOrder.CinemaID, strErrMessage)

                If ds Is Nothing Then
                    blnExternalPayment = True
                    Exit Sub
                Else
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            'now retrieve the required bank
                            drBankService = ds.Tables(0).Rows(0)

                            If CStr(Nz(drBankService("WebPay_strBankService"), "")) <> "" Then

                                'Use this to update card payment object - 
                                strPayBank = CStr(drBankService("WebPay_strBankService"))
                                strLinkPageRef = CStr(Nz(drBankService("WebPay_strLinkPage"), ""))
                                If strLinkPageRef.IndexOf(";") > 0 Then
                                    tmpStr = strLinkPageRef.Split(Chr(59))
                                    strLinkPageRef = tmpStr(1)
                                End If

                            Else
                                blnExternalPayment = True
                                Exit Sub
                            End If
                        Else
                            blnExternalPayment = True
                            Exit Sub
                        End If
                    Else
                        blnExternalPayment = True
                        Exit Sub
                    End If
                End If
            Catch ex As Exception
                blnExternalPayment = True
                Exit Sub
            End Try

            Dim paymentRequest = New Services.Requests.ActionVistaPaymentRequest
            With paymentRequest
                .BookingName = strCardName
                .UnpaidBooking = False 'I don't want Actionvistapayments Gateway to run paymentUnPaid
                .SetMemberOnPayment = blnLoyaltyChecked
                .SplitPaymentProcess = True
                .GetPrintData = True
                .PrintTemplate = ""
                .LoyaltyViaSalesServer = False
                .LoyaltyLocalSettings = Nothing
                .BrowserSession = Nothing
                .PrintTickets = False
                .GenerateConcessionVoucherPrintStream = False
                .PrintReceipt = True
                .UserLanguageTag = ietfTag

                'Set flags for print at home.					
                'If PrintAtHome = True then you want the actual receipt data to put on your screen, 
                'Set printstream = Y so you get the print data not the default piping to receipt printer
                '
                If PrintAtHome = "Y" Then
                    .PrintTemplate =
                        CStr(Nz(ConfigurationManager.AppSettings("PrintTemplateSalesSrvr"), ""))
                    .GetPrintData = True
                Else
                    .GetPrintData = False
                End If
            End With

            ReDim objPaymentData(0)
            objPaymentData(0) = objPD
            intRetVal = mobjOrder.ActionVistaPayment(paymentRequest, objPaymentData, blnPaymentSuccess,
                                                     blnExternalPayment, blnSingleSignOn, strLoyaltyTransactionID,
                                                     strBookingID)

            Select Case intRetVal
                Case Is = 0
                    'SUCCESSFUL cost out.
                    blnPaymentError = True
                    strOrderUserID = mobjOrder.UserId
                    strTransNo = CStr(mobjOrder.VistaTransNumber)
                    strAuthID = CStr(Nz(visAuthID.Value, ""))

                    If strPayBank = "" Or strLinkPageRef = "" Then
                        blnExternalPayment = True
                        Exit Sub
                    Else
                        If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
                            strRetMessage = strLinkPageRef & "?visLang=" & mstrCurrentLang
                        Else
                            strRetMessage = strLinkPageRef & "?visLang=1"
                        End If
                        strRetMessage = strRetMessage & "&visBookingNo=" & mobjOrder.VistaBookingNumber & "&visTransactionNo=" & strTransNo & "&visCinemaID=" & mobjOrder.CinemaID & _
                            "&visAmountCents=" & mobjOrder.OrderValueinCents & "&visUserID=" & strOrderUserID & "&visSessionID=" & strSessionID & "&visBankService=" & strPayBank & _
                            "&visPayerID=" & Nz(visPayerID.Value, "") & "&visAuthID=" & strAuthID
                    End If

                    'Record the card and transaction details before deleting the order (required for credit invoices)
                    Call mobjOrder.RecordWebPaymentData(objPD, CStr(Nz(visCardType.Value, "")), strPayBank, mstrCardName, _
                                                        mstrZipCode, mstrMobileMake, mstrMobileModel, mblnSendSMSTickets, _
                                                        mstrLoyaltyCardNumber, mstrCurrentLang, strAuthID, strTransNo, "N", "", strErrMessage)

                Case Is = -1
                    Call DataServices.ClientErrorMgr(-1, "Could not connect to the cinema. If this has been working previously check network is Ok. If setting up the site, make sure SalesSrvr and DCOM setup correctly at the cinema", "visWebPaymentConfirm - ibtnPayNow_Click", mstrConfigUtilAppID)
                    DisplayError("", ReadText(className, mstrCurrentLang, "error_ContactCinema") & " " & ReadText(className, mstrCurrentLang, "error_PleaseTryAgain"))
                Case Is = -2
                    Call DataServices.ClientErrorMgr(-1, "There was a problem querying or connecting to VISTAIT. Make sure the server is Ok and network is up. Check WebClient log for more details", "visWebPaymentConfirm - ibtnPayNow_Click", mstrConfigUtilAppID)
                    DisplayError("", ReadText(className, mstrCurrentLang, "error_LoadOrder") & " " & ReadText(className, mstrCurrentLang, "error_PleaseTryAgain"))
                Case Is = -17
                    Call DataServices.ClientErrorMgr(-1, "Payments not setup correct at the cinema. Check SalesSrvr, VistaDBEngine and PaymentModule logs at the Cinema", "visWebPaymentConfirm - ibtnPayNow_Click", mstrConfigUtilAppID)
                    DisplayError("", ReadText(className, mstrCurrentLang, "error_TechnicalCinema") & " " & ReadText(className, mstrCurrentLang, "error_PleaseTryAgain"))
                Case Else
                    Call DataServices.ClientErrorMgr(-1, "Problem making the payment, could not charge card so order has not been confirmed. Check SalesSrvr, VistaDBEngine, and PaymentModule logs at the cinema", "visWebPaymentConfirm - ibtnPayNow_Click", mstrConfigUtilAppID)
                    DisplayError("", ReadText(className, mstrCurrentLang, "error_GeneralPayError") & " " & ReadText(className, mstrCurrentLang, "error_PleaseTryAgain"))
            End Select

            If Not intRetVal = 0 And Not intRetVal = -15 Then
                'Reset the timer and start the count down again if the charge was not successful
                CountDown()
            End If

        Catch ex As Exception
            DataServices.ClientErrorMgr(-1, ex.Message.ToString, "visWebPaymentConfirm - ibtnPayNow_Click", mstrConfigUtilAppID)
            mblnUnexpectedErr = True
        Finally

            If objDataServices IsNot Nothing Then objDataServices.Dispose()
            objDataServices = Nothing

            txtDateOrderChanged.Value = CStr(mobjOrder.LastUpdated)

            If mblnUnexpectedErr Then
                If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
                    Response.Redirect("visPaymentError.aspx?visLang=" & mstrCurrentLang)
                Else
                    Response.Redirect("visPaymentError.aspx")
                End If
            ElseIf blnExternalPayment Then
                DisplayError("", ReadText(className, mstrCurrentLang, "error_PaymentSetupError"))
            ElseIf blnPaymentError Then
                'Payment error so go to the transfer page
                If Not (strRetMessage = "") Then
                    Server.Transfer(strRetMessage, True)
                Else
                    DisplayError("", ReadText(className, mstrCurrentLang, "error_GeneralPayError") & " " & ReadText(className, mstrCurrentLang, "error_PleaseTryAgain"))
                End If
            End If

        End Try

    End Sub

    Private Function ValidateDetails(ByRef ValidateError As String) As Boolean

        'Check that the input parameters are valid and complete

        Dim strErrMessage As String = ""
        Dim strMemberSearchMessage As String
        Dim intTotInv As Integer
        Dim tmpArr() As String
        Dim blnOK As Boolean
        Dim nCount As Integer

        ValidateError = ""

        blnOK = True

        Try

            tmpArr = mstrShowFieldsString.Split(Chr(59))
            For nCount = 0 To tmpArr.Length - 1

                If InStr(tmpArr(nCount), "EMAIL") > 0 And InStr(mstrRequiredFieldsString, ";EMAIL;") > 0 Then
                    'e-mail address required
                    If mstrEmail = "" Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_NoEmail")
                        blnOK = False
                        Exit For
                    End If
                    If Not ValidateEmail(mstrEmail) Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_InvalidEmail")
                        blnOK = False
                        Exit For
                    End If
                ElseIf InStr(tmpArr(nCount), "PHONE") > 0 And InStr(mstrRequiredFieldsString, ";PHONE;") > 0 Then
                    'Customer phone number required.
                    If mstrCustPhone = "" Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_NoCustPhone")
                        blnOK = False
                        Exit For
                    End If
                ElseIf (InStr(tmpArr(nCount), "CUSTNAME") > 0 And InStr(mstrRequiredFieldsString, ";CUSTNAME;") > 0) _
                        Or (InStr(tmpArr(nCount), "CARDNAME") > 0 And InStr(mstrRequiredFieldsString, ";CARDNAME;") > 0) Then
                    'Customer name on card required.
                    If mstrCardName = "" Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_NoCustName")
                        blnOK = False
                        Exit For
                    End If

                ElseIf (InStr(tmpArr(nCount), "CARDNUM") > 0) And (InStr(mstrRequiredFieldsString, ";CARDNUM;") > 0) Then
                    'Card Number is required
                    'Not needed for iPayDirect

                ElseIf (InStr(tmpArr(nCount), "CARDEXPIRY") > 0) And (InStr(mstrRequiredFieldsString, ";CARDEXPIRY;") > 0) Then
                    'Card Expiry is required
                    'Not needed for iPayDirect

                ElseIf (InStr(tmpArr(nCount), "CARDTYPE") > 0) And (InStr(mstrRequiredFieldsString, ";CARDTYPE;") > 0) Then
                    'Card type is required
                    'Not needed for iPayDirect

                ElseIf (InStr(tmpArr(nCount), "CARDCVC") > 0) And (InStr(mstrRequiredFieldsString, ";CARDCVC;") > 0) Then
                    'Card CVC number is required
                    'Not needed for iPayDirect

                    'Get rid of the Card Issue Number, it's not needed and is a liability concern printing it on the screen

                ElseIf (InStr(tmpArr(nCount), "ZIPCODE") > 0) And (InStr(mstrRequiredFieldsString, ";ZIPCODE;") > 0) Then
                    'Zip code required
                    If mstrZipCode = "" Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_NoZipCode")
                        blnOK = False
                        Exit For
                    End If
                    If Not IsNumeric(Trim(mstrZipCode)) Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_InvalidZipCode")
                        blnOK = False
                        Exit For
                    End If
                ElseIf (InStr(tmpArr(nCount), "ADDRESS1") > 0) And (InStr(mstrRequiredFieldsString, ";ADDRESS1;") > 0) Then
                    'address 1 is required
                    If mstrAddress1 = "" Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_NoAddress1")
                        blnOK = False
                        Exit For
                    End If
                ElseIf (InStr(tmpArr(nCount), "ADDRESS2") > 0) And (InStr(mstrRequiredFieldsString, ";ADDRESS2;") > 0) Then
                    'address 2 is required
                    If mstrAddress2 = "" Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_NoAddress2")
                        blnOK = False
                        Exit For
                    End If
                ElseIf (InStr(tmpArr(nCount), "SUBURB") > 0) And (InStr(mstrRequiredFieldsString, ";SUBURB;") > 0) Then
                    'Suburb is required
                    If mstrSuburb = "" Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_NoSuburb")
                        blnOK = False
                        Exit For
                    End If
                ElseIf (InStr(tmpArr(nCount), "STATE") > 0) And (InStr(mstrRequiredFieldsString, ";STATE;") > 0) Then
                    'State is required
                    If mstrState = "" Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_NoState")
                        blnOK = False
                        Exit For
                    End If
                ElseIf (InStr(tmpArr(nCount), "CITY") > 0) And (InStr(mstrRequiredFieldsString, ";CITY;") > 0) Then
                    'City is required
                    If mstrCity = "" Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_NoCity")
                        blnOK = False
                        Exit For
                    End If
                ElseIf (InStr(tmpArr(nCount), "SMSCHECKBOX") > 0) And (InStr(mstrRequiredFieldsString, ";SMSCHECKBOX;") > 0) Then
                    'The checkbox must be ticked if it is visible and required
                    If mblnSendSMSTickets = False Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_MustAgreeToSMS")
                        blnOK = False
                        Exit For
                    End If
                ElseIf (InStr(tmpArr(nCount), "MOBILEMAKE") > 0) And (InStr(mstrRequiredFieldsString, ";MOBILEMAKE;") > 0) Then
                    'Mobile make has to be selected if it is visible and required
                    If mstrMobileMake = "" Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_NoMobileMake")
                        blnOK = False
                        Exit For
                    End If

                ElseIf (InStr(tmpArr(nCount), "MOBILEMODEL") > 0) And (InStr(mstrRequiredFieldsString, ";MOBILEMODEL;") > 0) Then
                    'Mobile model has to be selected if it is visible and required
                    If mstrMobileModel = "" Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_NoMobileModel")
                        blnOK = False
                        Exit For
                    End If

                ElseIf (InStr(tmpArr(nCount), "MOBILELIST") > 0) And (InStr(mstrRequiredFieldsString, ";MOBILELIST;") > 0) Then
                    'Mobile list has to be selected if both the make and model are visible and required
                    If mstrMobileMake = "" Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_NoMobileMake")
                        blnOK = False
                        Exit For
                    End If
                    If mstrMobileModel = "" Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_NoMobileModel")
                        blnOK = False
                        Exit For
                    End If
                End If
            Next

            If mblnSendSMSTickets = True Then
                'Check if the telephone is entered.  This check is made if the telephone is not enetered on the 
                'screen or hidden by the ShowIfNot... config setting
                If mstrCustPhone = "" Then
                    ValidateError = ReadText(className, mstrCurrentLang, "validate_NoPhoneNumberForSMS")
                    blnOK = False
                    Exit Try
                End If

                'Check if the mobile model and mobile make has been selected. This is only compulsory if the ForceMobileDeviceInfo setting
                'is set to Y in the web.config. Pick up the values regardless because the customer might not have populated the value on the 
                'screen.
                If Nz(ConfigurationManager.AppSettings("ForceMobileDeviceInfo"), "N") = "Y" Then
                    If mstrMobileMake = "" And (InStr(mstrShowFieldsString, ";MOBILEMAKE;") > 0 Or InStr(mstrShowFieldsString, ";MOBILELIST;") > 0) Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_NoMobileMake")
                        blnOK = False
                        Exit Try
                    End If
                    If mstrMobileModel = "" And (InStr(mstrShowFieldsString, ";MOBILEMODEL;") > 0 Or InStr(mstrShowFieldsString, ";MOBILELIST;") > 0) Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_NoMobileModel")
                        blnOK = False
                        Exit Try
                    End If
                End If

            End If

            If Not mblnTermsChecked And mstrRequireAcceptanceOfTerms <> "N" Then
                ValidateError = ReadText(className, mstrCurrentLang, "validate_MustAgreeTerms")
                blnOK = False
                Exit Try
            End If

            If mblnLoyaltySignInChecked = True Then
                'Validate the email field
                If mstrEmail = "" Then
                    ValidateError = ReadText(className, mstrCurrentLang, "validate_NoEmail")
                    blnOK = False
                    Exit Try
                End If
                If Not ValidateEmail(mstrEmail) Then
                    ValidateError = ReadText(className, mstrCurrentLang, "validate_InvalidEmail")
                    blnOK = False
                    Exit Try
                End If

                'Validate the card number field
                If mstrLoyaltyCardNumber = "" Then
                    ValidateError = ReadText(className, mstrCurrentLang, "validate_NoLoyaltyCardNumber")
                    blnOK = False
                    Exit Try
                End If

                mobjOrder.LoyaltyLocalTimeoutSecs = mintLoyaltyConnTimeout

                'Search for the Member Loyalty.
                intTotInv = mobjOrder.LoyaltyMemberSearch("", "", "", mstrEmail, _
                                        _loyaltyCommunicationSettings.LoyaltyViaSalesServer, _loyaltyCommunicationSettings.LoyaltyLocalSettings, strMemberSearchMessage)

                If intTotInv >= 0 Then

                    If mobjOrder.LoyaltyMemberList Is Nothing Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_MemberNotFound")
                        blnOK = False
                        Exit Try
                    End If

                    If mobjOrder.LoyaltyMemberList.Count <= 0 Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_MemberNotFound")
                        blnOK = False
                        Exit Try
                    End If

                    Dim blnLoyaltyIDFound As Boolean
                    For nCount = 0 To mobjOrder.LoyaltyMemberList.Count - 1
                        If mobjOrder.LoyaltyMemberList(nCount).CardNumber = mstrLoyaltyCardNumber Then
                            'Have got a match
                            mstrLoyaltyFullName = mobjOrder.LoyaltyMemberList(nCount).FullName
                            mstrLoyaltyMemberID = mobjOrder.LoyaltyMemberList(nCount).MemberID
                            blnLoyaltyIDFound = True
                            Exit For
                        End If
                    Next
                    'Validate against searched results for the Loyalty ID.
                    If Not blnLoyaltyIDFound Then
                        ValidateError = ReadText(className, mstrCurrentLang, "validate_MemberNotFound")
                        blnOK = False
                        Exit Try
                    End If
                Else
                    mblnLoyaltyActive = False
                End If

            End If

        Catch
            blnOK = False
            ValidateError = ReadText(className, mstrCurrentLang, "validate_CouldNotValidate")
        Finally
            ValidateDetails = blnOK
        End Try

    End Function

    Private Sub DisplayError(ByVal MessageHeader As String, ByVal ErrorMessage As String, Optional ByVal IrrecoverableError As Boolean = False)

        Dim cell As TableCell
        Dim row As TableRow

        Try

            If MessageHeader <> "" Then
                With tblError
                    row = New TableRow
                    With row
                        .CssClass = "ErrorRow"
                        cell = New TableCell
                        cell.CssClass = "ErrorCell"
                        cell.ColumnSpan = 1
                        cell.Text = MessageHeader
                        .Cells.Add(cell)
                    End With
                    .Rows.Add(row)
                End With
            End If

            With tblError
                row = New TableRow
                With row
                    .CssClass = "ErrorRow"
                    cell = New TableCell
                    cell.CssClass = "ErrorCell"
                    cell.Text = ErrorMessage
                    .Cells.Add(cell)
                End With
                .Rows.Add(row)
            End With

            If IrrecoverableError Then 'Disable all data entry controls
                tblExtraCardDetails.Enabled = False
            End If

        Catch
        End Try

    End Sub

    Private Sub btnPayNowClick_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles btnPayNowClick.Click
        ibtnPayNow_Click(sender, Nothing)
    End Sub

    Private Sub btnCancelClick_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
       Handles btnCancelClick.Click
        ibtnCancel_Click(sender, Nothing)
    End Sub
    Private Sub ibtnCancel_Click(ByVal sender As System.Object, _
        ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibtnCancel.Click

        'Cancel the current order and return to the sessions list page

        Call CancelOrder()

        If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
            Response.Redirect(ConfigurationManager.AppSettings("SessionsURL") & "?visLang=" & mstrCurrentLang)
        Else
            Response.Redirect(ConfigurationManager.AppSettings("SessionsURL"))
        End If

    End Sub

    Private Function CancelOrder() As Boolean

        'Error handling
        Dim blnError As Boolean
        Dim blnResult As Boolean
        Try
            'We need to get the reference to the current order object
            If GetOrder() = False Then
                Call DataServices.ClientErrorMgr(-1, "Could not get local order. Maybe a problem connecting to or querying VISTAIT.", "visWebPaymentConfirm - CancelOrder", mstrConfigUtilAppID)
                blnError = True
                Exit Try
            End If

            If mobjOrder.TotalOrderCount > 0 Then

                Dim strErrMsg As String = ""
                If mobjOrder.Cancel(strErrMsg) = False Then
                    Call DataServices.ClientErrorMgr(-1, "Could not cancel the order at the cinema, so moving to ActiveTrans for cleanup when cinema is back online", "visWebPaymentConfirm - CancelOrder", mstrConfigUtilAppID)
                    If mobjOrder.MoveOrderForCancelling(strErrMsg) = False Then
                        Call DataServices.ClientErrorMgr(-1, "There was not only a problem cancelling your order (cinema may be unreachable) but there was also a problem moving your order for cancelling later on and deleting it. Technical personnel will be needed before this user can carry on with sales.", "visWebPaymentConfirm - CancelOrder", mstrConfigUtilAppID)
                        blnError = True
                    End If
                End If

                strErrMsg = ""

            End If

        Catch ex As Exception
            Call DataServices.ClientErrorMgr(-1, ex.Message.ToString, "visWebPaymentConfirm - CancelOrder", mstrConfigUtilAppID)
            blnError = True
        Finally
            If blnError Then
                blnResult = False
            Else
                blnResult = True
            End If
        End Try

        Return blnResult

    End Function

    Private Function GetCinemaOpName(ByRef CinemaOpName As String) As Boolean

        'This function gets a cinema's operator's name from the session ID of the 
        'first session in the order, so no matter which session is selected from 
        'the 'what's on' page, when 'Book Seat' is then selected, as long as this is
        'the first time this has been done in a booking, then this value will be used
        'for the hidden form element 'cinemaOpName' rather than this page being come to
        'by clicking 'Change seats' or 'Change tickets' links (again, first time they
        'have come to this page for this booking). Note that (if it is not already) when
        'this roperty is changed it should be wrapped by a cache or application state
        'variable for performance reasons (i.e. reduce DB traffic.)?

        Dim strErrMsg As String
        Dim objDataServices As DataServices

        Dim strSessList As String
        Dim ds As DataSet
        Dim objSess As Vista.Connect.WebClient.Session

        'Error handling
        Dim blnOK As Boolean

        objDataServices = GetDataServices()

        CinemaOpName = ""

        Try

            'Get the actual order object.
            If GetOrder() = False Then
                mblnUnexpectedErr = True
                Exit Try
            End If

            If mobjOrder IsNot Nothing Then

                'Call remote function to retrieve cinema operator name for this booking
                Dim strCinID As String = mobjOrder.CinemaID

                For Each objSess In mobjOrder.Sessions
                    'NB. currently only one session takes place in a booking
                    strSessList = CStr(objSess.SessionId)
                Next

                ds = objDataServices.GetCinemaOpName(strCinID, strSessList, strErrMsg)

                If ds Is Nothing Or strErrMsg <> "OK" Then
                    mblnUnexpectedErr = True
                    Exit Try
                Else
                    Try
                        CinemaOpName = CStr(ds.Tables(0).Rows(0).Item("CinOperator_strName"))
                    Catch ex As Exception
                        'If an exception occurs, it's because the cinema operator name has not been defined for the specific
                        'cinema being selected.  Therefore set the cinema operator name to blank.
                        CinemaOpName = ""
                    End Try
                End If
            End If
        Catch ex As Exception
            Call DataServices.ClientErrorMgr(-1, ex.Message.ToString, "visWebPaymentConfirm - GetCinemaOpName", mstrConfigUtilAppID)
            mblnUnexpectedErr = True
        Finally
            If Not (objDataServices Is Nothing) Then
                objDataServices.Dispose()
                objDataServices = Nothing
            End If

            If mblnUnexpectedErr = False Then
                blnOK = True
            Else
                blnOK = False
            End If
        End Try

        Return blnOK

    End Function

    Private Sub CheckPrintAtHome()

        Dim CinName As String = ""
        Dim CinFromEmail As String = ""
        Dim CinCopyEmailAddress As String = ""
        Dim CinErr As String = ""

        PrintAtHome = visUtilities.GetPrintAtHomeDetails(mobjOrder.CinemaID, _
                                                          CinFromEmail, _
                                                          CinName, _
                                                          CinCopyEmailAddress, _
                                                          CinErr)

        If CinErr <> "" Then
            Call DataServices.ClientErrorMgr(-1, CinErr, "visWebPaymentConfirm - CheckPrintAtHome", mstrConfigUtilAppID)
            mblnUnexpectedErr = True
        Else
            txtCinEmailFromAddress.Value = CinFromEmail
            txtCinEmailDisplayName.Value = CinName
            txtCinEmailCopyAddress.Value = CinCopyEmailAddress
        End If

    End Sub

    Private Sub CheckIfSURL()
        'To tell customers if they aren't using a secure site to collect credit card details
        Dim strURL As String
        Dim DemoNoSSLwarning As String
        Try
            DemoNoSSLwarning = ConfigurationManager.AppSettings("DemoNoSSLWarning")
        Catch ex As Exception
            DemoNoSSLwarning = "N"
        End Try

        strURL = Request.ServerVariables("HTTP_REFERER")
        If InStr(strURL, "https://") = 0 AndAlso (DemoNoSSLwarning <> "Y") Then
            DisplayError("", "The site is not setup to use a secure URL, please do this before making the site live")
        End If
    End Sub

    Friend Property PrintAtHome() As String
        Get
            Return txtPrintAtHome.Value
        End Get
        Set(ByVal Value As String)
            txtPrintAtHome.Value = Value
        End Set
    End Property

    Private Sub LoadForLoyalty()

        'Get the local order object
        If mobjOrder Is Nothing Then
            Exit Sub
        End If

        'Error handling
        Dim strErrMsg As String

        If mobjOrder.LoyaltyMemberData Is Nothing Then
            lblWelcome.Visible = False
            Exit Sub
        End If

        If Not Page.IsPostBack Then
            lblWelcome.Text += " " + mobjOrder.LoyaltyMemberData.FirstName
        End If

        If Not IsNumeric(mstrAbsTimeLimit) Then
            'Could not resolve the order time limit from the configuration
            mstrAbsTimeLimit = "300"
        End If
        mobjOrder.RefreshBrowserSession(GetUserLoyaltyID(Context), _
                                        mintLoyaltyTimeout, _
                                        CInt(mstrAbsTimeLimit) + mintLoyaltyTimeoutBuffer, _
                                        strErrMsg)

    End Sub

    Private Sub chkTerms_CheckedChanged(ByVal sender As Object, _
        ByVal e As System.EventArgs)
        'Flags whether the terms and conditions has been checked.
        mblnTermsChecked = CType(sender, WebControls.CheckBox).Checked
    End Sub

    Private Sub chkLoyalty_CheckedChanged(ByVal sender As Object, _
        ByVal e As System.EventArgs)
        'Flags whether the Sign into Loyalty has been checked.
        mblnLoyaltySignInChecked = CType(sender, WebControls.CheckBox).Checked
    End Sub

#Region "Mobile Phone implementation"

    Private Sub dropMobileMake_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'Set the focus on the dropMobileModel box if it is visible.

        Dim row As WebControls.TableRow
        Dim cell As WebControls.TableCell
        Dim ctl As Control

        For Each row In tblExtraCardDetails.Rows
            For Each cell In row.Cells
                If cell.HasControls Then
                    ctl = cell.Controls(0)
                    If ctl.ID = "dropMobileModel" Then
                        SetFocus(ctl)
                        Exit For
                    End If
                End If
            Next
        Next


    End Sub
    Private Sub ShowMobileDetails(ByVal MobileListType As String)

        Const JScript1 = "SaveMobileMakeSelected();setTimeout('document.forms[0].submit()',1000);"

        'Displays the controls for the mobile phone make, model and list when these fields must be shown.

        Dim tbl As WebControls.Table
        Dim row1 As WebControls.TableRow
        Dim cell1 As WebControls.TableCell
        Dim lbl As WebControls.Label
        Dim drop As WebControls.DropDownList
        Dim img As WebControls.Image

        tbl = tblExtraCardDetails

        'Check if the mobile make must be shown.
        If (MobileListType = "MobileMake") Or (MobileListType = "MobileList") Then

            row1 = New WebControls.TableRow
            With row1
                .CssClass = "PaymentDetailsRow"

                'Start with a cell as a spacer...
                cell1 = New WebControls.TableCell
                cell1.ColumnSpan = 1
                .Cells.Add(cell1)

                'Add a cell containing a label
                cell1 = New WebControls.TableCell
                cell1.ColumnSpan = 1
                lbl = New WebControls.Label
                lbl.ID = "lblMobileMake"
                lbl.CssClass = "PaymentDetailsSubHeader"
                lbl.Text = ReadText(className, mstrCurrentLang, "lblMobileMake")
                cell1.Controls.Add(lbl)
                .Cells.Add(cell1)

                'Add a spacer cell to match headings for txt and drop down boxes.
                cell1 = New WebControls.TableCell
                cell1.ColumnSpan = 2
                .Cells.Add(cell1)

                'Add a dropdownlist...
                cell1 = New WebControls.TableCell
                cell1.ColumnSpan = 1
                .Cells.Add(cell1)
                drop = New WebControls.DropDownList
                drop.ID = "dropMobileMake"
                drop.EnableViewState = True
                drop.CssClass = "PaymentDetailsDropDownList"
                drop.TabIndex = 1
                If MobileListType = "MobileList" Then
                    drop.Attributes.Add("onchange", JScript1)
                Else
                    drop.Attributes.Add("onchange", JScript1)
                End If
                AddHandler drop.SelectedIndexChanged, AddressOf Me.dropMobileMake_SelectedIndexChanged
                Call visUtilities.LoadMobileList("MOBILEMAKE", "", drop)
                cell1.Controls.Add(drop)
                .Cells.Add(cell1)

                If MobileListType = "MobileMake" Then
                    'Add a spacer cell to offset display of drop down boxes
                    cell1 = New WebControls.TableCell
                    cell1.ColumnSpan = 1
                    .Cells.Add(cell1)
                Else
                    'Spacer cell must have a rowspan 2 to push down the image.
                    cell1 = New WebControls.TableCell
                    cell1.ColumnSpan = 1
                    cell1.RowSpan = 2
                    img = New WebControls.Image
                    img.ID = "imgMobileThumb"
                    img.CssClass = "ImageMobileThumb"
                    img.Style("display") = "none"
                    cell1.Controls.Add(img)
                    .Cells.Add(cell1)
                End If

            End With

            tbl.Rows.Add(row1)
        End If

        'Check if the mobile model must be shown.
        If (MobileListType = "MobileModel") Or (MobileListType = "MobileList") Then

            row1 = New WebControls.TableRow
            With row1
                .CssClass = "PaymentDetailsRow"

                'Start with a cell as a spacer...
                cell1 = New WebControls.TableCell
                cell1.ColumnSpan = 1
                .Cells.Add(cell1)

                'Add a cell containing a label
                cell1 = New WebControls.TableCell
                cell1.ColumnSpan = 1
                lbl = New WebControls.Label
                lbl.ID = "lblMobileModel"
                lbl.CssClass = "PaymentDetailsSubHeader"
                lbl.Text = ReadText(className, mstrCurrentLang, "lblMobileModel")
                cell1.Controls.Add(lbl)
                .Cells.Add(cell1)

                'Add a spacer cell to match headings for txt and drop down boxes.
                cell1 = New WebControls.TableCell
                cell1.ColumnSpan = 2
                .Cells.Add(cell1)

                'Add a dropdownlist...
                cell1 = New WebControls.TableCell
                cell1.ColumnSpan = 1
                .Cells.Add(cell1)
                drop = New WebControls.DropDownList
                drop.ID = "dropMobileModel"
                drop.EnableViewState = True
                drop.CssClass = "PaymentDetailsDropDownList"
                drop.TabIndex = 1
                If MobileListType = "MobileList" Then
                    drop.Attributes.Add("onchange", "LoadMobileThumbnail();")
                End If

                Call visUtilities.LoadMobileList("MOBILEMODEL", txtSelectedMobileMake.Value, drop)
                cell1.Controls.Add(drop)
                .Cells.Add(cell1)

                If MobileListType = "MobileModel" Then
                    'Add a spacer cell to offset display of drop down boxes
                    cell1 = New WebControls.TableCell
                    cell1.ColumnSpan = 1
                    .Cells.Add(cell1)
                End If

            End With

            tbl.Rows.Add(row1)
        End If

        tbl = Nothing

    End Sub

#End Region

#Region "Basic Session Management"
    Private Function GetUserIDFromCookie() As String

        Dim strSesAndUsrCookies As String
        Dim cok As HttpCookie

        'Check if the site is configured to use cookies
        Try
            strSesAndUsrCookies = ConfigurationManager.AppSettings("UseCookies")
        Catch ex As Exception
            strSesAndUsrCookies = "Y"
        End Try

        'If the site is not configured to use cookies, use Session variables to retain/transfer the
        'SessionID/UserID.
        If strSesAndUsrCookies <> "N" Then
            'Read the SessionID from the cookie (if there is one set)
            If Not (Request.Cookies("visSessionID") Is Nothing) Then
                cok = Request.Cookies("visSessionID")
                Return cok.Value
            Else
                'No cookie present
                Return ""
            End If
        Else
            'Site not configured to use cookies.
            Return ""
        End If

    End Function
#End Region

    Private Sub InitOrderSummaryControl()

        Me.visOrderSummary.CurrentLanguage = mstrCurrentLang
        Me.visOrderSummary.Order = mobjOrder
        Me.visOrderSummary.PageMode = CStr(CInt(norraNix.visOrderSummary.PageModeType.CONFIRMPAYMENT))

        If visConfigSettings.EnableShoppingCart() Then
            Me.visOrderSummary.ShowButtons = True
        Else
            Me.visOrderSummary.ShowButtons = False
        End If

        AddHandler Me.visOrderSummary.CartChanged, AddressOf ProcessCartModification
        AddHandler Me.visOrderSummary.CartItemRemoved, AddressOf ProcessCartItemRemoved

    End Sub

    Private Sub UpdateOrderChangeCheck()
        GetOrder()
        txtDateOrderChanged.Value = CStr(mobjOrder.LastUpdated)
    End Sub

    Private Sub ProcessCartModification(ByVal sender As Object, ByVal e As EventArgs)
        UpdateOrderChangeCheck()
    End Sub

    Private Sub ProcessCartItemRemoved(ByVal sender As Object, ByVal e As EventArgs)
        UpdateOrderChangeCheck()
    End Sub

End Class
