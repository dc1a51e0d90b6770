' Shows the customer-facing error page and cancels the visitor's current order before showing it.
' On init it works out the display language and sets the back-button caption. On the first request
' it cancels the order, chooses a localised message from the AltMessage query value and logs that
' message. GetOrder fills mobjOrder, and CancelOrder then reads it. Exceptions in these steps are
' swallowed so the page still renders. The back button redirects to the shop or to the home page,
' depending on the "mode" query value and the language.
Imports System.Configuration
Imports System.Web.Mvc
Imports InternetTicketing.Domain
Imports InternetTicketing.Infrastructure.Localisation
Imports InternetTicketing.Infrastructure.Routing
Imports Vista.Connect.WebClient
Imports Vista.Connect.WebClient.DataServices
Imports Vista.Web

Public Class visError
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Order for the current user session, set by GetOrder and read by CancelOrder; stays Nothing
    ''' when no session ID is found or the lookup throws.
    ''' </summary>
    Private mobjOrder As Order
    Private mblnErr As Boolean
    Private Const className = "visError"
    ''' <summary>
    ''' Holds "1" or "2"; ibtnBack_Click treats "1" as English.
    ''' </summary>
    Private mstrCurrentLang As String
    Private mstrConfigUtilAppID As String = ""

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'No binding code should be put in Page_Init.
        '--------------------------------------------
        InitializeComponent()

        ' App ID passed to ClientErrorMgr when GetOrder logs a failure.
        mstrConfigUtilAppID = InternetTicketingApplication.DatabaseAppId

        ' get the current language from the query string if in DualLanguageMode
        Try
            ' visLang is read only in dual-language mode; any value other than "1" or "2",
            ' including a missing one, falls back to "1". For example, visLang=3 gives "1".
            If ConfigurationManager.AppSettings("DualLanguageMode") = "Y" Then
                mstrCurrentLang = Request.QueryString("visLang")
                ' In VB a Nothing string compares equal to "", so the first test already catches a
                ' missing parameter.
                If mstrCurrentLang = "" Or mstrCurrentLang Is Nothing Or (mstrCurrentLang <> "1" And mstrCurrentLang <> "2") Then
                    mstrCurrentLang = "1"
                End If
            Else
                mstrCurrentLang = "1"
            End If
        Catch
            mstrCurrentLang = "1"
        End Try

        ' Runs on every request, postbacks included, so the back-button caption always matches the
        ' destination ibtnBack_Click will choose.
        InitImages()

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Try
            ' Postbacks from the back button skip this block, so the order is not cancelled again
            ' and the message is not rebuilt.
            If Not IsPostBack Then
                CancelOrder()

                sorry_label.InnerText = Global.InternetTicketing.Infrastructure.Localisation.ErrorPage.Sorry

                ' LCase makes the match case-insensitive; a missing AltMessage compares equal to
                ' "" and gets the generic Error text.
                Dim strAltMessage As String = LCase(Request.QueryString("AltMessage"))
                ' A non-empty value that matches none of these branches leaves lblError with the
                ' text it already has.
                If strAltMessage <> "" Then
                    If strAltMessage = "maxpaymentattempts" Then
                        lblError.InnerText = Global.InternetTicketing.Infrastructure.Localisation.ErrorPage.MaxPaymentAttempts
                    ElseIf strAltMessage = "sessionnotexist" Then
                        lblError.InnerText = Global.InternetTicketing.Infrastructure.Localisation.ErrorPage.SessionNotExist
                    ElseIf strAltMessage = "notickets" Then
                        lblError.InnerText = Global.InternetTicketing.Infrastructure.Localisation.ErrorPage.NoTickets
                    ElseIf strAltMessage = "closedcinema" Then
                        lblError.InnerText = Global.InternetTicketing.Infrastructure.Localisation.ErrorPage.ClosedCinema
                    ElseIf strAltMessage = "closedsite" Then
                        lblError.InnerText = Global.InternetTicketing.Infrastructure.Localisation.ErrorPage.ClosedSite
                    ElseIf strAltMessage = "createpdf" Then
                        lblError.InnerText = Global.InternetTicketing.Infrastructure.Localisation.ErrorPage.CreatePdf
                    ElseIf strAltMessage = "orderdeleted" Then
                        lblError.InnerText = Global.InternetTicketing.Infrastructure.Localisation.ErrorPage.OrderDeleted
                    ElseIf strAltMessage = "expaymentbank" Then
                        lblError.InnerText = Global.InternetTicketing.Infrastructure.Localisation.ErrorPage.BankError
                    ElseIf strAltMessage = "expaymentweb" Then
                        lblError.InnerText = Global.InternetTicketing.Infrastructure.Localisation.ErrorPage.WebError
                    ElseIf strAltMessage = "exprepaymentcinema" Then
                        lblError.InnerText = Global.InternetTicketing.Infrastructure.Localisation.ErrorPage.PrePaymentError
                    ElseIf strAltMessage = "expaymentcinema" Then
                        lblError.InnerText = Global.InternetTicketing.Infrastructure.Localisation.ErrorPage.CinemaError
                    ElseIf strAltMessage = "expaymentconnector" Then
                        lblError.InnerText = Global.InternetTicketing.Infrastructure.Localisation.ErrorPage.ConnectorCommError
                        ' Only the connector message gets token substitution; every other message
                        ' is shown as stored.
                        If lblError.InnerText.IndexOf("<CONTACT>") >= 0 Then
                            ' replace the token with the contact details
                            lblError.InnerText = lblError.InnerText.Replace("<CONTACT>", Nz(Request.QueryString("Contact"), ""))
                        End If
                    End If
                Else
                    lblError.InnerText = Global.InternetTicketing.Infrastructure.Localisation.ErrorPage.Error
                End If

                ' The logger comes from the MVC dependency resolver and records whichever message
                ' was chosen; a failure here is swallowed by the empty Catch below.
                Dim objLogger = DependencyResolver.Current.GetService(Of Vista.Web.ILogger)()
                objLogger.LogMessage("Customer Error Message: " & lblError.InnerText)

            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Leaves the order alone when payment has started and WarnUsersAfterPaymentStart is "Y".
    ''' Otherwise it tries Cancel and, if that returns False, falls back to MoveOrderForCancelling.
    ''' </summary>
    Private Sub CancelOrder()
        Try
            GetOrder()
            If mobjOrder IsNot Nothing Then
                If mobjOrder.PaymentStarted And ConfigurationManager.AppSettings("WarnUsersAfterPaymentStart") = "Y" Then
                    Exit Sub
                Else
                    Dim strError As String = ""
                    ' strError receives the failure text but is not inspected here.
                    If mobjOrder.Cancel(strError) = False Then
                        mobjOrder.MoveOrderForCancelling(strError)
                    End If
                    strError = ""
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the session ID, then loads its order into mobjOrder. mobjOrder can still be set
    ''' when strError is not "OK", because CancelOrder checks only for Nothing.
    ''' </summary>
    Private Sub GetOrder()
        Dim strError As String
        Dim userSessionID As String
        Try
            userSessionID = GetUserSessionID(Me.Context)
            ' Trim makes a whitespace-only ID count as missing.
            If Trim(userSessionID) = "" Then
                ClientErrorMgr(-1, "Customer ID cannot be resolved, therefore could not make an order for this customer as could not uniquely identify them. This should not happen, potentially someone trying to hack the site, so catch here.", "visError - GetOrder", mstrConfigUtilAppID)
                mblnErr = True
            Else
                mobjOrder = visUtilities.GetOrder(userSessionID, strError)
                If mobjOrder Is Nothing Or strError <> "OK" Then
                    mblnErr = True
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' mode=shop sends the visitor to the online shop, anything else to the home page, both in the
    ''' language chosen in Page_Init.
    ''' </summary>
    Private Sub ibtnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ibtnBack.ServerClick
        Dim isEnglish As Boolean = (mstrCurrentLang = "1")
        If Request.QueryString("mode") = "shop" Then
            Response.Redirect(TicketingUrls.GetOnlineShopUrl(isEnglish))
        Else
            Response.Redirect(BrowsingUrls.GetHomeUrl(isEnglish))
        End If
    End Sub

    Private Sub InitImages()
        If Request.QueryString("mode") = "shop" Then
            back_inner.InnerText = Global.InternetTicketing.Infrastructure.Localisation.ErrorPage.TryAgain
        Else
            back_inner.InnerText = Global.InternetTicketing.Infrastructure.Localisation.ErrorPage.ReturnToHomePage
        End If
    End Sub

End Class
