' Shows a warning page for a visitor whose current order has already entered payment, and lets
' them abandon it or cancel it and start again. Page_Load runs three steps in a fixed order:
' settings and language, then control text, then order details. Any step that fails sets mblnErr,
' and the Finally block then redirects to the error page. The settings step must run first,
' because InitLang reads both the language code and the order-lock flag that it sets. The Continue
' handler cancels the order and sends the visitor back to ticket selection with the same query
' string.
Imports Vista.Connect.WebClient
Imports System.Text
Imports System.Configuration

Public Class visOrderInProgress

    Inherits System.Web.UI.Page

    Const className As String = "visOrderInProgress"
    Private mobjOrder As Order
    Private mblnErr As Boolean
    Private mstrCurrentLang As String
    Private mblnLockOrders As Boolean

#Region "Page Load"
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try

            InitClassLevelVariables()
            InitLang()

            InitCurrentSessionData()

        Catch ex As Exception
            ' Logs the failure with code -1 and this page's location, then flags it so the Finally
            ' block redirects.
            DataServices.ClientErrorMgr(-1, ex.Message.ToString, "visOrderInProgress - Page_Load", GetDBAppId())
            mblnErr = True
        Finally
            ' GetOrder can also set mblnErr without throwing, so both thrown and flagged failures
            ' end up here.
            If mblnErr Then
                ' The error page is told the language only in dual-language mode, so it keeps the
                ' visitor's language.
                If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
                    Response.Redirect("visError.aspx?visLang=" & mstrCurrentLang)
                Else
                    Response.Redirect("visError.aspx")
                End If
            End If
        End Try


    End Sub

    Private Sub InitClassLevelVariables()
        Try
            If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
                mstrCurrentLang = Request.QueryString("visLang")
                ' Any value other than exactly "1" or "2" falls back to "1". For example,
                ' visLang=3 or a missing visLang both give "1".
                If mstrCurrentLang = "" Or mstrCurrentLang Is Nothing Or (mstrCurrentLang <> "1" And mstrCurrentLang <> "2") Then
                    mstrCurrentLang = "1"
                End If
            Else
                mstrCurrentLang = "1"
            End If
        Catch
            mstrCurrentLang = "1"
        End Try
        ' Orders are locked when the config setting is "Y" or the request carries visNoContinue=Y.
        ' Either one alone hides the Continue button in InitLang.
        mblnLockOrders = (Nz(ConfigurationManager.AppSettings("LockOrdersAfterPaymentStart"), "N") = "Y") _
                    Or (Nz(Request("visNoContinue"), "N") = "Y")
    End Sub

    Private Sub InitLang()
        PageTitle.Text = ReadText("visCommon", mstrCurrentLang, "WebSiteTitle")
        If mstrCurrentLang = 2 Then
            ibtnCancel.ImageUrl = "Images/Lang2/OrderInProgressCancel.gif"
            ibtnContinue.ImageUrl = "Images/Lang2/OrderInProgressContinue.gif"
        Else
            ibtnCancel.ImageUrl = "Images/OrderInProgressCancel.gif"
            ibtnContinue.ImageUrl = "Images/OrderInProgressContinue.gif"
        End If
        ibtnContinue.AlternateText = ReadText(className, mstrCurrentLang, "ibtnContinue")
        ibtnCancel.AlternateText = ReadText(className, mstrCurrentLang, "ibtnCancel")
        lblOrderInProgress.Text = ReadText(className, mstrCurrentLang, "lblOrderInProgress")
        lblSessionLabel.Text = ReadText(className, mstrCurrentLang, "lblSessionLabel")
        lblLastUpdateLabel.Text = ReadText(className, mstrCurrentLang, "lblLastUpdateLabel")
        ' When locked, only Cancel is offered, and the messages switch to the no-continue wording.
        If mblnLockOrders Then
            ibtnContinue.Visible = False
            lblMessage1.Text = ReadText(className, mstrCurrentLang, "lblMessage1_NoContinue")
            lblMessage2.Text = ReadText(className, mstrCurrentLang, "lblMessage2_NoContinue")
        Else
            lblMessage1.Text = ReadText(className, mstrCurrentLang, "lblMessage1")
            lblMessage2.Text = ReadText(className, mstrCurrentLang, "lblMessage2")
        End If
    End Sub

    Private Sub InitCurrentSessionData()

        Dim datLastUpdated As DateTime
        Dim sessionItem As Session

        ' GetOrder sets mblnErr when it finds no order, so a missing order leads to the error
        ' page, not an empty page.
        GetOrder()

        If Not mobjOrder Is Nothing Then
            ' If payment has not started, the date and session labels keep their markup values.
            If mobjOrder.PaymentStarted Then
                datLastUpdated = mobjOrder.LastUpdated
                lblLastUpdateData.Text = GetDate(datLastUpdated, mstrCurrentLang) & " " & FormatTime(datLastUpdated)
                Dim sessionData As New StringBuilder
                For Each sessionItem In mobjOrder.Sessions
                    ' The separator goes in only once the builder holds text, so the first session
                    ' starts with no leading break.
                    If sessionData.ToString <> "" Then
                        sessionData.Append("<br />")
                    End If
                    ' Language 2 shows the alternate film title, and every other code shows the
                    ' main title.
                    If mstrCurrentLang = "2" Then
                        sessionData.Append(sessionItem.AltFilmTitle)
                    Else
                        sessionData.Append(sessionItem.FilmTitle)
                    End If
                    sessionData.Append(" @ ")
                    ' Each entry reads "Title @ Cinema<br />date time". Two sessions give "A @
                    ' X<br />d t<br />B @ Y<br />d t".
                    sessionData.Append(GetCinemaName(GetDBAppId(), mstrCurrentLang, CStr(sessionItem.SessionId), mobjOrder.CinemaID))
                    sessionData.Append("<br />")
                    sessionData.Append(GetDate(sessionItem.SessionTime, mstrCurrentLang) & " " & FormatTime(sessionItem.SessionTime))
                Next
                lblSessionData.Text = sessionData.ToString()
            Else
                Return
            End If
        End If
    End Sub

    Private Sub GetOrder()
        Dim strStatus As String
        Try
            Dim strUserSessionID As String
            strUserSessionID = GetUserSessionID(Context)  'Gets or creates the user session Id.
            ' A blank or whitespace-only session ID means the visitor cannot be matched to an
            ' order, so the error is logged and flagged.
            If Trim(strUserSessionID) = "" Then
                'Error - unable to create the user session Id.
                'Should not happen.
                'Potentially hacking, so raise an error
                DataServices.ClientErrorMgr(-1, "Customer ID cannot be resolved, therefore could not make an order for this customer as could not uniquely identify them. This should not happen, potentially someone trying to hack the site, so catch here.", "visOrderInProgress - GetOrder", GetDBAppId)
                mblnErr = True
                Return
            End If
            mobjOrder = visUtilities.GetOrder(strUserSessionID, strStatus)
            ' The order is treated as failed if either nothing came back or the status is anything
            ' other than "OK".
            If mobjOrder Is Nothing Or strStatus <> "OK" Then
                'Handle error
                mblnErr = True
                Return
            End If
        Catch
            ' Any exception only raises the flag, and Page_Load handles the redirect.
            mblnErr = True
        End Try
    End Sub

#End Region

#Region "Cancel/Continue"

    Private Sub ibtnCancel_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibtnCancel.Click
        ' The order is not touched here; the visitor is simply sent to the home page URL from app
        ' settings.
        Response.Redirect(ConfigurationManager.AppSettings("HomePageURL"))
    End Sub

    Private Sub ibtnContinue_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibtnContinue.Click
        Dim strQueryURL As String
        Dim strCommand As StringBuilder = New StringBuilder
        strCommand.Append("?")
        ' Rebuilds the incoming query string, keeping only the first value of each key and
        ' URL-encoding values but not keys. For example, visLang=2&x=a b becomes ?visLang=2&x=a+b.
        For Each strKey As String In Request.QueryString.Keys
            strCommand.Append(strKey)
            strCommand.Append("=")
            strCommand.Append(Server.UrlEncode(CStr(Request.QueryString.GetValues(strKey).GetValue(0))))
            strCommand.Append("&")
        Next
        ' This drops the trailing "&". If there were no keys, it drops the lone "?", leaving an
        ' empty suffix.
        strCommand.Remove(strCommand.Length - 1, 1)
        ' The current order is cancelled before the redirect, so ticket selection starts with no
        ' order in payment.
        Order.CancelOrderDirect(GetUserSessionID(Context), GetDBAppId, GetConnectString, strQueryURL)
        Response.Redirect("visSelectTickets.aspx" & strCommand.ToString)
    End Sub

#End Region

End Class
