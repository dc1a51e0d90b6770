' Turns ticket-confirmation data from the incoming request into an automatic cross-page post to
' the booking confirmation URL. Page_Load reads form and query-string values and passes each
' through JScriptSafeString. It writes them into a startup script that fills the hidden inputs of
' frmPost and then clicks btnSubmit, whose PostBackUrl points at the confirmation page.
' InitClassLevelVariables chooses the language code "1" or "2" before any text or URL is built, so
' both page events call it first.
Imports System.Text
Imports System.Configuration


Public Class visPost
    Inherits System.Web.UI.Page

    Protected WithEvents PageTitle As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents frmPost As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents cinema As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents cinemaid As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents film As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents sessiondate As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents sessiontime As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents bookingno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents transno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents products As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents email As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents cinemaop As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtOrderTotal As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtPrintAtHome As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCinEmailDisplayName As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCinEmailFromAddress As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCinEmailCopyAddress As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtSMSSuccess As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtLtyTimeoutErr As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtLtyBalances As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents custmobilemake As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents custmobilemodel As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents smstext As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents smsphonenum As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents smsbookingno As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents smsmoviename As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents smssessiontime As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents smscinemaname As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btnSubmit As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Language code, always "1" or "2" once InitClassLevelVariables has run; it selects the
    ''' ReadText strings, the third argument to GetConfirmationUrl and the appended visLang value.
    ''' </summary>
    Private mstrCurrentLang As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents Hidden1 As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' The language must be set before ReadText runs, because ReadText takes mstrCurrentLang as its
    ''' language argument.
    ''' </summary>
    Private Sub Page_Init(sender As System.Object, e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
        InitClassLevelVariables()
        ' Looks up the "WebSiteTitle" entry of the "visCommon" text set in the current language,
        ' with an empty string as the last argument.
        PageTitle.Text = ReadText("visCommon", mstrCurrentLang, "WebSiteTitle", "")

    End Sub

    ''' <summary>
    ''' Recomputes the language from the current query string, then builds a client script that
    ''' copies every value into frmPost and submits it to the confirmation page.
    ''' </summary>
    Private Sub Page_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Dim sbScript As New StringBuilder

        Dim strBookingNo As String
        Dim strTransNo As String
        Dim strCinemaID As String
        Dim strMovieName As String
        Dim strCinemaName As String
        Dim strEmail As String
        Dim strSessionDate As String
        Dim strSessionTime As String
        Dim strCinemaOpName As String
        Dim strTicketInfo As String
        Dim strOrderTotal As String
        Dim strPrintAtHome As String

        'get new language code
        InitClassLevelVariables()

        ' Request.Item searches the query string, form, cookies and server variables in that
        ' order, so these txt values may arrive by either GET or POST.
        strMovieName = JScriptSafeString(Request.Item("txtMovieName"))

        strCinemaName = JScriptSafeString(Request.Item("txtCinemaName"))
        strCinemaOpName = JScriptSafeString(Request.Item("txtCinemaOpName"))
        strEmail = JScriptSafeString(Request.Item("txtEmail"))
        strTicketInfo = JScriptSafeString(Request.Item("txtTicketInfo"))
        strSessionDate = JScriptSafeString(Request.Item("txtSessionDate"))
        strSessionTime = JScriptSafeString(Request.Item("txtSessionTime"))
        strOrderTotal = JScriptSafeString(Request.Item("txtOrderTotal"))
        strPrintAtHome = JScriptSafeString(Request.Item("txtPrintAtHome"))
        Dim strCinEmailDisplayName As String
        Dim strCinEmailFromAddress As String
        Dim strCinEmailCopyAddress As String

        strCinEmailDisplayName = JScriptSafeString(Request.Item("txtCinEmailDisplayName"))
        strCinEmailFromAddress = JScriptSafeString(Request.Item("txtCinEmailFromAddress"))
        strCinEmailCopyAddress = JScriptSafeString(Request.Item("txtCinEmailCopyAddress"))

        ' Booking number, transaction number and cinema id are read only from the query string,
        ' never from posted form fields.
        strBookingNo = JScriptSafeString(Request.QueryString.Item("bookingno"))
        strTransNo = JScriptSafeString(Request.QueryString.Item("transno"))
        ' The transaction number is replaced by the result of InvokeNum with "SET_NUM", and that
        ' result is what reaches the transno field.
        strTransNo = InvokeNum("SET_NUM", strTransNo)
        strCinemaID = JScriptSafeString(Request.QueryString.Item("cinemaid"))

        Dim blnSMSSuccess As String
        Dim strLtyBalances As String
        Dim strLtyTimeoutErr As String
        Dim strSMSNumber As String
        Dim strSMSMobileMake As String
        Dim strSMSMobileModel As String
        Dim strSMSBodyText As String
        Dim strSMSBookingNo As String
        Dim strSMSSessionMovieName As String
        Dim strSMSSessionDateTime As String
        Dim strSMSSessionCinemaName As String

        blnSMSSuccess = JScriptSafeString(Request.QueryString.Item("visSMSSuccess"))  'used in digital ticket
        strLtyTimeoutErr = JScriptSafeString(Request.QueryString.Item("visLtyTimeoutErr")) 'used to indicate Lty timeout when redemption restriction screen
        strLtyBalances = JScriptSafeString(Request.QueryString.Item("visLtyBalances")) 'used to send balance to digital ticket

        ' The SMS values come only from the query string and are copied one-to-one into the sms
        ' and custmobile hidden inputs further down.
        strSMSNumber = JScriptSafeString(Request.QueryString.Item("visSMSMobileNumber"))
        strSMSMobileMake = JScriptSafeString(Request.QueryString.Item("visSMSMobileMake"))
        strSMSMobileModel = JScriptSafeString(Request.QueryString.Item("visSMSMobileModel"))
        strSMSBodyText = JScriptSafeString(Request.QueryString.Item("visSMSBodyText"))
        strSMSBookingNo = JScriptSafeString(Request.QueryString.Item("visSMSBookingNumber"))
        strSMSSessionMovieName = JScriptSafeString(Request.QueryString.Item("visSMSSessionMovieName"))
        strSMSSessionDateTime = JScriptSafeString(Request.QueryString.Item("visSMSSessionDateTime"))
        strSMSSessionCinemaName = JScriptSafeString(Request.QueryString.Item("visSMSSessionCinemaName"))

        ' Each statement assigns one hidden input by its name under document.frmPost, so every
        ' input named here must render with that exact name inside frmPost.
        sbScript.Append("<script language='javascript'>")
        ' Values are placed between single quotes in the script text, so they go through
        ' JScriptSafeString before being concatenated.
        sbScript.Append("  document.frmPost.cinema.value = '" + strCinemaName + "';")


        'pass cinemaid for bapi version = 4 ticketInfo dlls
        sbScript.Append("  document.frmPost.cinemaid.value = '" + strCinemaID + "';")

        sbScript.Append("  document.frmPost.cinemaop.value = '" + strCinemaOpName + "';")

        sbScript.Append("  document.frmPost.film.value = '" + strMovieName + "';")
        sbScript.Append("  document.frmPost.sessiondate.value = '" + strSessionDate + "';")
        sbScript.Append("  document.frmPost.sessiontime.value = '" + strSessionTime + "';")
        sbScript.Append("  document.frmPost.bookingno.value = '" + strBookingNo + "';")
        sbScript.Append("  document.frmPost.transno.value = '" + strTransNo + "';")
        sbScript.Append("  document.frmPost.products.value = '" + strTicketInfo + "';")
        sbScript.Append("  document.frmPost.email.value = '" + strEmail + "';")
        sbScript.Append("  document.frmPost.txtOrderTotal.value = '" + strOrderTotal + "';")
        sbScript.Append("  document.frmPost.txtPrintAtHome.value = '" + strPrintAtHome + "';")

        sbScript.Append("  document.frmPost.txtCinEmailDisplayName.value = '" + strCinEmailDisplayName + "';")
        sbScript.Append("  document.frmPost.txtCinEmailFromAddress.value = '" + strCinEmailFromAddress + "';")
        sbScript.Append("  document.frmPost.txtCinEmailCopyAddress.value = '" + strCinEmailCopyAddress + "';")

        sbScript.Append("  document.frmPost.txtLtyBalances.value = '" + strLtyBalances + "';")
        sbScript.Append("  document.frmPost.txtSMSSuccess.value = '" + blnSMSSuccess + "';")
        sbScript.Append("  document.frmPost.txtLtyTimeoutErr.value = '" + strLtyTimeoutErr + "';")

        sbScript.Append("  document.frmPost.custmobilemake.value='" + strSMSMobileMake + "';")
        sbScript.Append("  document.frmPost.custmobilemodel.value='" + strSMSMobileModel + "';")
        sbScript.Append("  document.frmPost.smstext.value='" + strSMSBodyText + "';")
        sbScript.Append("  document.frmPost.smsphonenum.value='" + strSMSNumber + "';")
        sbScript.Append("  document.frmPost.smsbookingno.value='" + strSMSBookingNo + "';")
        sbScript.Append("  document.frmPost.smsmoviename.value='" + strSMSSessionMovieName + "';")
        sbScript.Append("  document.frmPost.smssessiontime.value='" + strSMSSessionDateTime + "';")
        sbScript.Append("  document.frmPost.smscinemaname.value='" + strSMSSessionCinemaName + "';")

        Dim strAction As String
        ' The third argument is True for every language code except "2", so the default language
        ' "1" gives True.
        strAction = InternetTicketing.Infrastructure.Routing.TicketingUrls.GetConfirmationUrl(strCinemaID, strBookingNo, mstrCurrentLang <> "2")

        ' In dual-language mode the language follows the post. For example "Confirm.aspx?x=1"
        ' becomes "Confirm.aspx?x=1&visLang=2", and "Confirm.aspx" becomes
        ' "Confirm.aspx?visLang=2".
        If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
            btnSubmit.PostBackUrl = strAction + If(strAction.Contains("?"), "&", "?") + "visLang=" + mstrCurrentLang
        Else
            btnSubmit.PostBackUrl = strAction
        End If

        ' Clicking the button posts frmPost to its PostBackUrl. This needs the button's rendered
        ' id to be exactly "btnSubmit".
        sbScript.Append("  document.getElementById('btnSubmit').click();")
        sbScript.Append("</script>")

        ' A startup script is emitted near the end of the form, after the hidden inputs it
        ' assigns, so the elements exist when it runs; the "Post" key stops a second registration
        ' under the same key.
        RegisterStartupScript("Post", sbScript.ToString)

    End Sub

    ''' <summary>
    ''' Outside dual-language mode the code is always "1". In dual-language mode visLang is kept
    ''' only when it is exactly "1" or "2", so a missing, empty or other value such as "3" falls
    ''' back to "1".
    ''' </summary>
    Private Sub InitClassLevelVariables()

        'to get language from URL
        Try
            If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then

                ' Request.QueryString.Item returns Nothing when visLang is absent; the check below
                ' treats that the same as an empty string.
                mstrCurrentLang = Request.QueryString.Item("visLang")

                'set to default value
                If mstrCurrentLang = "" Or mstrCurrentLang Is Nothing Or (mstrCurrentLang <> "1" And mstrCurrentLang <> "2") Then
                    mstrCurrentLang = "1"
                End If

            Else
                mstrCurrentLang = "1"
            End If
        Catch
            ' Any exception while reading configuration or the query string also leaves the
            ' default language "1".
            mstrCurrentLang = "1"
        End Try


    End Sub

End Class
