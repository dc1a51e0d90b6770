Imports System.Configuration
Imports System.Web

Public Class visWebPayment3DSecurePay
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Prefix for the source argument of every ClientErrorMgr call in this page, combined with the
    ''' method name (for example "visWebPayment3DSecurePay - GetOrder").
    ''' </summary>
    Const className As String = "visWebPayment3DSecurePay"
    ''' <summary>
    ''' Filled by InitClassLevelVariables and passed to every ClientErrorMgr call. Page_Load runs
    ''' that method first so that later errors are logged with a resolved application ID.
    ''' </summary>
    Dim mstrConfigUtilAppID As String = ""

    ''' <summary>
    ''' Loaded by GetOrder. GetOrderWebPaymentData, AuthorisePayment and the CINEMAID/SESSION_ID
    ''' fields all read this object, so they can only run after GetOrder has returned True.
    ''' </summary>
    Dim mobjOrder As Vista.Connect.WebClient.Order
    ''' <summary>
    ''' Kept as text and only turned into a number with CLng in AuthorisePayment. That happens after
    ''' an IsNumeric check, so a bad value becomes a logged error rather than a conversion
    ''' exception.
    ''' </summary>
    Dim mstrAmountCents As String = "0"
    Dim mstrBookingNo As String = ""
    Dim mstrTransNo As String = ""
    Dim mstrCinemaID As String = ""
    Dim mstrEmail As String = ""
    Dim mstrCustName As String = ""
    Dim mstrPhoneNumber As String = ""
    Dim mstrMobileMake As String = ""
    Dim mstrMobileModel As String = ""
    Dim mstrUserID As String = ""
    Dim mstrSessionID As String = ""
    Dim mstrBankService As String = ""
    Dim mstrCardType As String = ""
    Dim mstrSendSMS As String = ""
    Dim mstrLoyaltyCardNumber As String = ""
    ''' <summary>
    ''' Defaults to "1" so the redirect URLs built in Page_Load's Finally still carry a language
    ''' when the order data never loaded.
    ''' </summary>
    Dim mstrCurrentLang As String = "1"

    Dim mstrWSCode As String = ""
    ''' <summary>
    ''' Can hold a masked number containing dots. GetOrderWebPaymentData splices mstrCardMid into
    ''' it, and AuthorisePayment may move the original into CARD_NO_64 and overwrite this field with
    ''' a fixed numeric value.
    ''' </summary>
    Dim mstrCardNumber As String = ""
    Dim mstrCardExpiryMonth As String = ""
    Dim mstrCardExpiryYear As String = ""
    Dim mstrCardValidMonth As String = ""
    Dim mstrCardValidYear As String = ""
    Dim mstrCardIssueNum As String = ""
    ''' <summary>
    ''' Set from the third underscore-separated segment of the MD request value. AuthorisePayment
    ''' blanks it again when the bank service's two-phase flag is exactly "N".
    ''' </summary>
    Dim mstrCardCVC As String = ""
    Dim mstrZipCode As String = ""
    Dim mstrGatewayAuthID As String = ""
    Dim mstrVistaTransRef As String = ""

    ''' <summary>
    ''' Holds the raw MD request value for a moment, then only its first underscore-separated
    ''' segment. RefreshSessionID treats a non-empty value as the web session ID in place of the
    ''' cookie.
    ''' </summary>
    Dim mstrMDSessId As String = ""
    Dim mstrCardMid As String = ""

    ''' <summary>
    ''' Read together with mintPayState in Page_Load's Finally. When the state is PAY_OK, a later
    ''' error still sends the user to the error page instead of the finish page.
    ''' </summary>
    Dim mblnError As Boolean
    ''' <summary>
    ''' Filled only after the purchase call, from the CONTACTREF entry of the payment hashtable. It
    ''' is appended to the connector-communication error URL and stays Nothing when no such entry is
    ''' read.
    ''' </summary>
    Dim mstrHelpContactRef As String

    '---------------------------------------------------------- PAYMENT STATE CONSTANTS
    Private Const PAY_OK As Integer = 0
    ''' <summary>
    ''' Initial state. It remains in place whenever the flow stops before AuthorisePayment maps a
    ''' purchase return code.
    ''' </summary>
    Private Const PAY_NOT_INITIATED As Integer = 2
    ''' <summary>
    ''' Also passed as the error code to every ClientErrorMgr call in this page, not only used as a
    ''' payment state.
    ''' </summary>
    Private Const PAY_ERR_GENERAL As Integer = -1
    ''' <summary>
    ''' Set when VistaPaymentRequest returns -14; Page_Load then redirects to visPaymentError.aspx.
    ''' </summary>
    Private Const PAY_ERR_BANKDECLINE As Integer = -2
    ''' <summary>
    ''' Set when VistaPaymentRequest returns -28; the redirect then includes the help contact
    ''' reference.
    ''' </summary>
    Private Const PAY_ERR_CONNECTORCOMM As Integer = -3
    '------------------------------------------------------------------------ VARIBLES

    Private mintPayState As Integer = PAY_NOT_INITIATED '      Vista payment state


    ''' <summary>
    ''' The order of calls matters. DecodeMDVar must run before RefreshSessionID, which reads
    ''' mstrMDSessId. RefreshSessionID stores the session ID that GetOrder reads back.
    ''' GetOrderWebPaymentData fills the amount and card fields that AuthorisePayment sends. The
    ''' Context items are only set after a successful purchase, just before the Finally transfers
    ''' the request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            '--------------------------------------------------------------------------
            'INITIALISE CLASS LEVEL VARIABLES
            '--------------------------------------------------------------------------
            Call InitClassLevelVariables()

            '-----------------------------------------------------------------------------------
            'DECODE ANY MPI PASSED VARIABLES
            '-----------------------------------------------------------------------------------
            Call DecodeMDVar()

            '-----------------------------------------------------------------------------------
            'FRIG SESSION ID
            '-----------------------------------------------------------------------------------
            Call RefreshSessionID()

            '----------------------------------------------------------------------------------
            'GET CURRENT ORDER REF FROM VISTAIT DAT, REFRESH SESSION VARIABLES
            '----------------------------------------------------------------------------------
            If GetOrderWebPaymentData() = False Then
                Exit Sub
            End If

            '-------------------------------
            'MAKE THE PURCHASE 
            '-------------------------------
            If AuthorisePayment() = False Then
                Exit Sub
            End If

            '-------------------------------------------------------------------------------------------
            'SET ASPX CONTEXT OBJECTS SO WE HAVE AN ORDER REFRENCE AT time OF COMMITING DATA TO VISTAWEB
            '--------------------------------------------------------------------------------------------
            Call SetContextElements()

        Catch ex As Exception
            ' The state is not changed here. An exception thrown after a PAY_OK result still
            ' reaches the error page through the mblnError check below.
            Call Vista.Connect.WebClient.DataServices.ClientErrorMgr(PAY_ERR_GENERAL, "An unexpected error has occurred while processing a 3DSecure payment - " & ex.Message.ToString, className & " - Page_Load", mstrConfigUtilAppID)
            mblnError = True
        Finally
            '-------------------------------------------------------------------
            'REDIRECT ACCORDING TO OUTCOME
            '-------------------------------------------------------------------
            Select Case mintPayState
                Case PAY_OK
                    If mblnError Then
                        Response.Redirect("visError.aspx?visLang=" & mstrCurrentLang & "&AltMessage=ExPaymentWeb")
                    Else
                        ' Server.Transfer keeps the same request, so the Context.Items set by
                        ' SetContextElements are still visible to the finish page. A
                        ' Response.Redirect would start a new request and lose them.
                        Server.Transfer("visWebPaymentFinish.aspx", True)
                    End If

                ' If mblnError is not set in this state, no redirect or transfer happens and this
                ' page renders its own output.
                Case PAY_NOT_INITIATED
                    'Dont care about this state here
                    If mblnError = True Then
                        Response.Redirect("visError.aspx?visLang=" & mstrCurrentLang & "&AltMessage=ExPrePaymentCinema")
                    End If

                Case PAY_ERR_GENERAL
                    Response.Redirect("visError.aspx?visLang=" & mstrCurrentLang & "&AltMessage=ExPaymentCinema")

                Case PAY_ERR_BANKDECLINE
                    ' A bank decline goes to its own page without an AltMessage key.
                    Response.Redirect("visPaymentError.aspx?visLang=" & mstrCurrentLang)

                Case PAY_ERR_CONNECTORCOMM
                    ' When no CONTACTREF was read back, the Contact parameter ends up empty.
                    Response.Redirect("visError.aspx?visLang=" & mstrCurrentLang & "&AltMessage=ExPaymentConnector&Contact=" & mstrHelpContactRef)
            End Select
        End Try
    End Sub


    Private Sub InitClassLevelVariables()
        ' Reads the WebClientAppID setting and falls back to "VistaWebClient" when the setting is
        ' null. The same fallback applies in the Catch if reading the configuration throws.
        Try
            '--------------------------------------------
            'PICK UP APP SECTION IN CONFIG FILE FOR LOCATING CONNECTION STRING, USERNAME AND PASSWORD
            '---------------------------------------------------------------------------------------------
            mstrConfigUtilAppID = visUtilities.Nz(ConfigurationManager.AppSettings("WebClientAppID"), "VistaWebClient")
        Catch ex As Exception
            mstrConfigUtilAppID = "VistaWebClient"
        End Try
    End Sub
    ''' <summary>
    ''' Parses the MD request value as underscore-separated parts: part 0 is the session ID, part 1
    ''' the card middle digits, part 2 the CVC, and any further parts are ignored. For example,
    ''' "abc_123456_789" gives mstrMDSessId "abc", mstrCardMid "123456", and InvokeNum's result for
    ''' "789" as the CVC.
    ''' </summary>
    Private Sub DecodeMDVar()
        ' Request(key) searches the query string, form, cookies and server variables. A missing MD
        ' becomes "", which leaves every MD-derived field empty and makes RefreshSessionID fall
        ' back to the cookie.
        mstrMDSessId = visUtilities.Nz(Request("MD"), "")

        If mstrMDSessId <> "" Then
            Dim strSplit() As String
            strSplit = mstrMDSessId.Split("_"c)

            ' With only one segment, just the session ID is replaced, and mstrCardMid and
            ' mstrCardCVC keep their empty defaults.
            For intPtr As Integer = 0 To strSplit.Length - 1
                If intPtr = 0 Then
                    ' Overwrites the raw MD string with its first segment, so RefreshSessionID
                    ' later sees only the session part.
                    mstrMDSessId = strSplit(0)
                ElseIf intPtr = 1 Then
                    mstrCardMid = strSplit(1)
                ElseIf intPtr = 2 Then
                    mstrCardCVC = visUtilities.InvokeNum("GET_NUM", strSplit(2))  'Transforms clear value into integer only values
                Else
                    Exit For
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns False with mblnError set on any failure. Page_Load then stops while the state is
    ''' still PAY_NOT_INITIATED, which redirects with ExPrePaymentCinema. Every value the later
    ''' steps need is copied into fields here, because the DataSet is disposed in the Finally.
    ''' </summary>
    Private Function GetOrderWebPaymentData() As Boolean

        Dim objWebPayDS As DataSet
        Dim strMessage As String

        Try
            '----------------------------------------------------------------------------
            'LETS GET OUR ORDER OBJECT - WE WILL ALSO STORE IN CONTEXT SO WE CAN COMMIT ON BEHALF OF THE WEBSITE
            '----------------------------------------------------------------------------
            If GetOrder() = False Then
                mblnError = True
                Return False
            End If

            '------------------------------------------------------------------------------------------
            'READ ORDER WINDOW PARAMS FROM VISTAIT DATABASE 
            '------------------------------------------------------------------------------------------
            mstrUserID = mobjOrder.UserId
            ' Numeric order values are turned into strings here. The amount is turned back into a
            ' number with CLng in AuthorisePayment.
            mstrAmountCents = CStr(mobjOrder.OrderValueinCents)
            mstrBookingNo = CStr(mobjOrder.VistaBookingNumber)
            mstrTransNo = CStr(mobjOrder.VistaTransNumber)
            mstrCinemaID = (mobjOrder.CinemaID)

            Dim objSession As Vista.Connect.WebClient.Session
            ' Only the first session of the order is used. An order with no sessions throws here,
            ' and the Catch below turns that into a False result.
            objSession = mobjOrder.Sessions(0)
            mstrSessionID = CStr(objSession.SessionId)

            ' strMessage is not inspected. If the returned DataSet has no table or no first row,
            ' the Rows(0) reads below throw and the Catch returns False.
            objWebPayDS = mobjOrder.GetWebPaymentData(mstrUserID, strMessage)

            mstrBankService = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strBankService"), "")
            mstrCardType = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strCardType"), "")
            mstrEmail = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strEmail"), "")
            mstrCustName = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strCustName"), "")
            mstrPhoneNumber = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strPhone"), "")
            mstrMobileMake = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strMobileMake"), "")
            mstrMobileModel = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strMobileModel"), "")
            mstrSendSMS = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strSMSChecked"), "")
            mstrLoyaltyCardNumber = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strLoyaltyCardNumber"), "")
            mstrCurrentLang = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strLanguage"), "1")

            mstrWSCode = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strWSCode"), "")
            ' When the column is null, a fixed masked value containing dots is used, so the splice
            ' below still finds a dot.
            mstrCardNumber = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strCardNumber"), "411111......1111")

            ' When the expiry columns are null, they default to the current month ("MM") and the
            ' four-digit current year.
            mstrCardExpiryMonth = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strCardExpiryMonth"), Format(Today, "MM"))
            mstrCardExpiryYear = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strCardExpiryYear"), Format(Today, "yyyy"))
            mstrCardValidMonth = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strCardValidMonth"), "")
            mstrCardValidYear = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strCardValidYear"), "")
            mstrCardIssueNum = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strCardIssueNum"), "")
            mstrZipCode = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strZipCode"), "")
            mstrGatewayAuthID = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strGatewayAuthID"), "")
            mstrVistaTransRef = visUtilities.Nz(objWebPayDS.Tables(0).Rows(0).Item("OrderWP_strVistaTransRef"), "")

            ' Inserts the middle digits at the first dot and then removes every dot. For example,
            ' "12......34" with mid "5678" becomes "125678......34" and then "12567834". If there
            ' is no dot, IndexOf returns -1, Insert throws, and the Catch returns False.
            If mstrCardMid <> "" Then            'Insert first 6 digits
                mstrCardNumber = mstrCardNumber.Insert(mstrCardNumber.IndexOf("."), mstrCardMid).Replace(".", "")
            End If

            Return True

        Catch ex As Exception
            Call Vista.Connect.WebClient.DataServices.ClientErrorMgr(PAY_ERR_GENERAL, ex.Message.ToString, className & " - GetOrderWebPaymentData", mstrConfigUtilAppID)
            mblnError = True
            Return False

        Finally
            ' Runs on success as well as failure; the needed values were already copied into the
            ' class fields.
            If Not objWebPayDS Is Nothing Then
                objWebPayDS.Dispose()
                objWebPayDS = Nothing
            End If

        End Try
    End Function

    ''' <summary>
    ''' Chooses the web session ID from the MD value when present, otherwise from the cookie. Only
    ''' the MD value is written back with SetUserSessionID, which GetOrder reads next. A loyalty
    ''' customer found for that session ID is stored in the Context.
    ''' </summary>
    Private Sub RefreshSessionID()
        '-----------------------------------------------------------------------------------------------------
        'FRIG SESSION ID
        'IF YOU HAVE BEEN USING COOKIES TRY AND RETRIEVE COOKIE ELSE CHECK MPI RETURNED PARAMETER !!
        Dim strWebSessionID As String
        Dim strLoyaltyCustomerId As String
        Dim strMessage As String
        '---------------------------------------------------------------------
        strWebSessionID = ""
        strLoyaltyCustomerId = ""
        strMessage = ""

        If mstrMDSessId = "" Then
            ' Can return "" when the cookie is missing or cookies are turned off. The loyalty
            ' lookup below is still called with that empty ID.
            strWebSessionID = GetUserIDFromCookie() 'Try to obtain from cookie
        Else
            strWebSessionID = mstrMDSessId
            visUtilities.SetUserSessionID(strWebSessionID, Context)
        End If

        ' strMessage is not checked. Only a non-empty customer ID changes the Context.
        strLoyaltyCustomerId = Vista.Connect.WebClient.Order.GetLoyaltyBrowserSession(strWebSessionID, visUtilities.GetDBAppId, visUtilities.GetConnectString, strMessage)
        '----------------------------------------------------------------------
        If strLoyaltyCustomerId <> "" Then
            visUtilities.SetUserLoyaltyID(strLoyaltyCustomerId, Context)
        End If
    End Sub

    ''' <summary>
    ''' Exit Try in the inner block skips the rest of that block, and the outer Finally always
    ''' assigns the result from blnError. blnError starts False, so only a logged failure path
    ''' returns False.
    ''' </summary>
    Private Function GetOrder() As Boolean
        Dim strMessage As String
        Dim strWebSessionID As String
        Dim blnError As Boolean
        '--------------------------------------------------------------------------
        Try
            '--------------------------------------------------------------------------------------------------
            'GET THE ORDER ID FROM THE ASPX SESSION STORE CUS WE HAVENT MESSED WITH HEADER DATA IN ASPX SITE
            '---------------------------------------------------------------------------------------------------

            Try
                ' On the MD path, RefreshSessionID has just stored this value with
                ' SetUserSessionID. A blank or whitespace-only ID stops here without loading any
                ' order.
                strWebSessionID = visUtilities.GetUserSessionID(Context)
                If Trim(strWebSessionID) = "" Then
                    Call Vista.Connect.WebClient.DataServices.ClientErrorMgr(PAY_ERR_GENERAL, "Customer ID cannot be resolved, therefore could not make an order for this customer as could not uniquely identify them. This should not happen, potentially someone trying to hack the site, so catch here.", className & " - GetOrder", mstrConfigUtilAppID)
                    blnError = True
                    Exit Try
                End If

                mobjOrder = visUtilities.GetOrder(strWebSessionID, strMessage)
                ' Or evaluates both sides, which is harmless here because the message test does
                ' not touch mobjOrder. Success requires the message to be exactly "OK".
                If mobjOrder Is Nothing Or strMessage <> "OK" Then
                    Call Vista.Connect.WebClient.DataServices.ClientErrorMgr(PAY_ERR_GENERAL, "Could not get order. Maybe a problem connecting to or querying the VISTAIT database.", className & " - GetOrder", mstrConfigUtilAppID)
                    blnError = True
                    Exit Try
                End If

            Catch ex As Exception
                Call Vista.Connect.WebClient.DataServices.ClientErrorMgr(PAY_ERR_GENERAL, ex.Message.ToString, className & " - GetOrder", mstrConfigUtilAppID)
                blnError = True
            End Try

        Finally
            If blnError = True Then
                GetOrder = False
            Else
                GetOrder = True
            End If

        End Try
    End Function

    ''' <summary>
    ''' Looks up the bank service settings for the card type and cinema, and builds a hashtable of
    ''' gateway fields in a form that depends on the bank service. It then makes one PURCHASE
    ''' request and maps the return code to mintPayState. Only the 0, -14, -28 and other-code
    ''' results set a payment state. The early failures set mblnError and leave PAY_NOT_INITIATED in
    ''' place.
    ''' </summary>
    Private Function AuthorisePayment() As Boolean
        Dim objWebParamsDS As DataSet
        Dim strWebParamsMess As String
        Dim objHash As Hashtable

        Dim lngRetVal As Integer
        Dim lngRetry As Integer
        Dim strSavedCardType As String

        Dim objVistaDS As Vista.Connect.WebClient.DataServices
        Dim objWebParamRow As DataRow
        Dim strBankService As String
        Dim strCCTwoPhase As String
        Dim strVista3DSInputFields As String
        Dim strVista3DSOutputFields As String
        Dim arrPayFields() As String
        Dim arrReturnFields() As String
        Dim strVPCValue As String
        Dim intPtr As Integer
        Dim intPtr2 As Integer
        Dim strKeyField As String
        '----------------------------------------------------------------------------------

        Try
            strSavedCardType = mstrCardType 'SO CAN SET WEBPMTTYPE BACK AFTER PURCHASE CALL
            lngRetry = 0

            '------------------------------------------------------------------------------------------------------------------------------
            'GET THE PARAMETERS DEFINED FOR THIS FUNDING OPTION -VALID BUT MERGED WEB/APP PAYMENT TYPES FROM BACK OFFICE WILL HAVE SOME EXTRA PARAMTER FIELDS TO PICK UP FROM THE BACK OFFICE
            '------------------------------------------------------------------------------------------------------------------------------
            objVistaDS = visUtilities.GetDataServices()
            strBankService = ""
            strCCTwoPhase = ""
            strVista3DSInputFields = ""
            strVista3DSOutputFields = ""
            strVPCValue = ""
            '------------------------------------------------------------------------------------------------------------------------------
            Try
                ' The inner Finally disposes objVistaDS even when the lookup throws; the outer
                ' Catch then logs that exception.
                objWebParamsDS = objVistaDS.GetPayTypeBankService(mstrCardType, mstrCinemaID, strWebParamsMess)
            Finally
                objVistaDS.Dispose()
            End Try

            ' Leaves mintPayState at PAY_NOT_INITIATED, so Page_Load shows the ExPrePaymentCinema
            ' error.
            If objWebParamsDS Is Nothing Then
                mblnError = True
                Return (False)
            End If

            ' With no table or no row, strBankService and strCCTwoPhase stay "". The CVC is then
            ' kept, and the generic branch below splits an empty input list, so only
            ' PAYMENT_TRANSNUMBER is added.
            If objWebParamsDS.Tables.Count > 0 AndAlso objWebParamsDS.Tables(0).Rows.Count > 0 Then
                objWebParamRow = objWebParamsDS.Tables(0).Rows(0)
                strBankService = visUtilities.Nz(objWebParamRow.Item("WebPay_strBankService"), "")
                ' A null two-phase column defaults to "N", which blanks the CVC below.
                strCCTwoPhase = visUtilities.Nz(objWebParamRow.Item("WebPay_strCCTwoPhase"), "N")
                strVista3DSInputFields = visUtilities.Nz(objWebParamRow.Item("WebPay_strVista3DSInputFields2"), "")
                strVista3DSOutputFields = visUtilities.Nz(objWebParamRow.Item("WebPay_strVista3DSOutputFields2"), "")
            End If

            If IsNumeric(mstrAmountCents) = True Then

                '------------------------------------------------------------------
                'NEED TO REFRESH COMMITMENT VARIABLES IN ORDER TO GET TO CONNECTOR
                '------------------------------------------------------------------
                objHash = New Hashtable

                ' Only the exact value "N" clears the CVC; "" or any other value keeps it.
                If strCCTwoPhase = "N" Then
                    mstrCardCVC = ""
                End If

                ' UCase makes the bank service comparison ignore case.
                If UCase(strBankService) = "VISYESPAYWEB" Or UCase(strBankService) = "VISCOMMIDEAWEB" Then
                    objHash("PA_RES") = visUtilities.Nz(Request("PaRes"), "")
                    objHash("AUTH_ID") = mstrGatewayAuthID

                    ' In a single-line If, both statements after Then are conditional. A
                    ' non-numeric card number is moved into CARD_NO_64, and mstrCardNumber gets a
                    ' fixed numeric value for the card number argument.
                    If Not IsNumeric(mstrCardNumber) Then objHash("CARD_NO_64") = mstrCardNumber : mstrCardNumber = "4111111111111111"

                ElseIf UCase(strBankService) = "VISCITIBANKWEB" Then
                    ' The DR value is taken from the request, and the order's cinema and user ID
                    ' are added beside it.
                    objHash("DR") = visUtilities.Nz(Request("DR"), "")
                    objHash("CINEMAID") = mobjOrder.CinemaID
                    objHash("SESSION_ID") = mobjOrder.UserId

                ElseIf UCase(strBankService) = "VISCOMTRUST" Then
                    objHash("AUTH_ID") = mstrGatewayAuthID

                    If Not IsNumeric(mstrCardNumber) Then objHash("CARD_NO_64") = mstrCardNumber : mstrCardNumber = "4111111111111111"

                Else
                    '-----------------------------------------------
                    arrPayFields = Split(strVista3DSInputFields, ";")

                    ' Fields come from the configured semicolon list. For "PA_RES;ZIP_CODE;X" the
                    ' keys are PA_RES (the PaRes request value), ZIP_CODE (mstrZipCode) and X
                    ' (""). Matching ignores case, but each key is stored as written in the
                    ' configuration. Empty entries, such as one after a trailing ";", are skipped.
                    For intPtr = 0 To arrPayFields.Length - 1
                        strVPCValue = ""

                        If arrPayFields(intPtr) <> "" Then
                            Select Case UCase(arrPayFields(intPtr))

                                Case "PA_RES"
                                    strVPCValue = visUtilities.Nz(Request("PaRes"), "")
                                Case "AUTH_ID"
                                    strVPCValue = mstrGatewayAuthID
                                Case "DR"
                                    strVPCValue = visUtilities.Nz(Request("DR"), "")
                                Case "CINEMAID"
                                    strVPCValue = mobjOrder.CinemaID
                                Case "SESSION_ID"
                                    strVPCValue = mobjOrder.UserId
                                Case "ZIP_CODE"
                                    strVPCValue = mstrZipCode
                                Case "CARD_NO_64"
                                    ' Unlike the fixed branches, this always moves the card number
                                    ' into CARD_NO_64, whether or not it is numeric.
                                    strVPCValue = mstrCardNumber : mstrCardNumber = "4111111111111111"
                            End Select
                            objHash(arrPayFields(intPtr)) = strVPCValue
                        End If
                    Next
                    '----------------------------------------
                End If

                ' Added for every bank service branch.
                objHash("PAYMENT_TRANSNUMBER") = mstrVistaTransRef

                '-----------------------------------------------------------
                'RUN THE CREDIT CARD PURCHASE - NOT FOR A GIFT VOUCHER
                '-----------------------------------------------------------

                While lngRetry < 1
                    ' Because the bound is 1, this runs once: a result of -28 raises lngRetry to 1
                    ' and ends the loop. objHash is read for CONTACTREF after the call, so values
                    ' flow through it in both directions.
                    lngRetVal = mobjOrder.VistaPaymentRequest("PURCHASE", CLng(mstrAmountCents), mstrWSCode, Trim(mstrCardNumber), strSavedCardType, mstrCardExpiryMonth, mstrCardExpiryYear, mstrCardValidMonth, mstrCardValidYear, mstrCardIssueNum, mstrCardCVC, True, objHash, strVista3DSOutputFields, strWebParamsMess)

                    Select Case lngRetVal
                        Case Is <> -28
                            Exit While
                    End Select
                    lngRetry = lngRetry + 1
                End While

                '-----------------------------------------------------------------------------------------------------------------------------
                'READ BACK HELP CONTACT REFERENCE IF PRESENT
                '-----------------------------------------------------------------------------------------------------------------------------
                If UCase(strBankService) = "VISCOMMIDEAWEB" Then
                    mstrHelpContactRef = CStr(objHash("CONTACTREF"))
                Else
                    ' For other bank services, CONTACTREF is read only when it appears in the
                    ' configured output field list. Otherwise mstrHelpContactRef stays Nothing.
                    arrReturnFields = Split(strVista3DSOutputFields, ";")

                    For intPtr2 = 0 To arrReturnFields.Length - 1
                        strKeyField = UCase(arrReturnFields(intPtr2))
                        Select Case strKeyField
                            Case "CONTACTREF"
                                mstrHelpContactRef = visUtilities.Nz(objHash("CONTACTREF"), "")
                        End Select
                    Next
                End If

                '-----------------------------------------------------------------------------------------------------------------------------
                'SET PAYMENT STATUS INTO SESSION VARIABLE FOR FINISH PAGE TO READ - ITS EASIER TO CODE |OK|FALSE|ERRORS ETC...
                '-----------------------------------------------------------------------------------------------------------------------------

                Select Case lngRetVal
                    ' These branches set mintPayState but not mblnError, so Page_Load's redirect
                    ' depends on the state alone. Only code 0 returns True, which lets
                    ' SetContextElements run.
                    Case 0
                        mintPayState = PAY_OK
                        Return (True)
                    Case -14
                        mintPayState = PAY_ERR_BANKDECLINE
                        Return (False)
                    Case -28
                        mintPayState = PAY_ERR_CONNECTORCOMM
                        Return False
                    Case Else
                        Call Vista.Connect.WebClient.DataServices.ClientErrorMgr(PAY_ERR_GENERAL, "Purchase was not successful. PaymentRequest error code = " & lngRetVal.ToString, className & " - AuthorisePayment", mstrConfigUtilAppID)
                        mintPayState = PAY_ERR_GENERAL
                        Return (False)
                End Select
            Else
                ' A non-numeric amount stops the purchase before CLng would throw, leaving the
                ' state at PAY_NOT_INITIATED.
                Call Vista.Connect.WebClient.DataServices.ClientErrorMgr(PAY_ERR_GENERAL, "Order data has come back corrupted. Cannot make purchase.", className & " - AuthorisePayment", mstrConfigUtilAppID)
                mblnError = True
                Return (False)
            End If

        Catch ex As Exception
            ' An exception raised before the return code is mapped leaves PAY_NOT_INITIATED in
            ' place, so Page_Load shows the ExPrePaymentCinema error.
            Call Vista.Connect.WebClient.DataServices.ClientErrorMgr(PAY_ERR_GENERAL, ex.Message.ToString, className & " - AuthorisePayment", mstrConfigUtilAppID)
            mblnError = True
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Context.Items only lasts for the current request. These values therefore reach
    ''' visWebPaymentFinish.aspx only because Page_Load moves there with Server.Transfer.
    ''' </summary>
    Private Sub SetContextElements()
        '----------------------------------------------------------------------------------------------
        'Set global context objects which will then be used for executing a server transfer to Create Order asp page.
        'These will basically consititute some 'user choices' on the previous payment asp
        'and values that have been collected from the main vista payment web service.
        '------------------------------------------------------------------------------------------------------
        Context.Items("visLang") = mstrCurrentLang
        Context.Items("visBookingNo") = Me.mstrBookingNo
        Context.Items("visCinemaID") = Me.mstrCinemaID
        Context.Items("visEmail") = Me.mstrEmail
        Context.Items("visName") = Me.mstrCustName
        Context.Items("visPhone") = Me.mstrPhoneNumber
        Context.Items("visMobileMake") = Me.mstrMobileMake
        Context.Items("visMobileModel") = Me.mstrMobileModel
        Context.Items("visUserID") = Me.mstrUserID
        Context.Items("visBankService") = Me.mstrBankService
        Context.Items("visCardType") = Me.mstrCardType
        Context.Items("visSendSMS") = Me.mstrSendSMS
        Context.Items("visLoyaltyCard") = Me.mstrLoyaltyCardNumber
        Context.Items("visTransNo") = Me.mstrTransNo
        ' Fixed to "Y" on this path, to mark that the order went through the web payment flow.
        Context.Items("visWebPay") = "Y"
        ' Passes the gateway authorisation ID read from the web payment data on as visGatewayRef.
        Context.Items("visGatewayRef") = Me.mstrGatewayAuthID
    End Sub

    ''' <summary>
    ''' Returns the visSessionID cookie value unchanged, or "" when the cookie is absent or cookies
    ''' are turned off.
    ''' </summary>
    Private Function GetUserIDFromCookie() As String
        '---------------------------------------------------------------------------------------
        'DEFAULT TO USING COOKIES IF ANY (ENCRYPTED) ELSE GET FROM THE QUERY STRING (CLEAR)

        Dim strUseCookies As String
        '-----------------------------------------------------------------------------
        Try
            ' A missing setting gives Nothing, which compares unequal to "N", so cookies are used.
            ' Only an explicit "N" turns them off.
            strUseCookies = ConfigurationManager.AppSettings("UseCookies")
        Catch
            ' If reading the configuration throws, cookies are used.
            strUseCookies = "Y"
        End Try

        If strUseCookies <> "N" Then ' Use cookies

            If Not Request.Cookies("visSessionID") Is Nothing Then
                Dim visSessionID As HttpCookie
                visSessionID = Request.Cookies("visSessionID")
                Return visSessionID.Value
            Else
                Return ("")
            End If
        Else
            Return ("")
        End If
    End Function
End Class
