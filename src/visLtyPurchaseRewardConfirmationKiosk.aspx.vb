Imports Ninject
Imports Vista.Connect.Services.Requests.LoyaltyRewards
Imports Vista.Connect.Services.Responses.LoyaltyRewards
Imports Vista.Connect.WebClient
Imports InternetTicketing.Domain.Services
Imports InternetTicketing.Infrastructure
Imports Vista.Web
Imports Vista.Connect.Loyalty
Imports Vista.Connect.Services
Imports Vista.Web.Language
Imports System.Text
Imports System.Web.UI.WebControls

''' <summary>
''' Kiosk version which allows users to confirm the purchase of a loyalty reward.
''' </summary>
''' <remarks>Please note there is a confirmation page for the web version of the site (visLtyPurchaseRewardConfirmation.aspx) which should be updated when this page is updated.</remarks>
Partial Public Class visLtyPurchaseRewardConfirmationKiosk
    Inherits System.Web.UI.Page

#Region "Variables And Dependencies"

    Private Const className As String = "visLtyPurchaseRewardConfirmation"
    Private mstrCurrentLang As String
    Private mobjOrder As Vista.Connect.WebClient.Order
    Private _loyaltyCinemas As IList(Of LoyaltyCinema)
    ''' <summary>
    ''' Set by GetOrder and by InitClassLevelVariables when reading input fails; a new page instance
    ''' is created for each request, so it starts False every time.
    ''' </summary>
    Private mblnHasError As Boolean
    ''' <summary>
    ''' These item fields come from the request parameters on the first load and from the hidden
    ''' inputs on postbacks (see InitClassLevelVariables).
    ''' </summary>
    Private mstrItemGroup, mstrItemClass, mstrItemCode, mstrItemName As String
    Private blIsCollected As Boolean
    Private mstrRecognitionId, mstrPointsCost, mstrLimitToComplexId, mstrPickupNotes, mstrPickupExpiry, mstrCollectionDueDate As String
    Private mblnIsKioskMode As Boolean
    ''' <summary>
    ''' Client-side id of a label in the opener window; after a successful purchase it is passed to
    ''' the opener's UpdateRedeemedItemQtyTotal.
    ''' </summary>
    Private mstrQtyRemainingLabelId As String
    Private mstrImageURLDir As String

    Private Const LTY_LOCAL_TIMEOUT As Integer = -25

    Private _loyaltyMemberCacheService As ILoyaltyMemberCacheService
    Private _userSessionService As IUserSessionService
    Private _loyaltyRewardShopService As ILoyaltyRewardService
    Private _clientApplicationConfigurationService As IClientApplicationConfigurationService
    Private _internetTicketingConfigurationService As IInternetTicketingConfigurationService
    Private _loyaltyPointsSerice As LoyaltyPointsService
    Private _authenticationService As IAuthenticationService
    Private _formattingService As IFormattingService
    Private _loyaltyPreferenceService As ILoyaltyPreferenceService
    Private _userLanguageService As IUserLanguageService
    Private _restLoyaltyService As IRestLoyaltyService
    Private _logger As Vista.Web.ILogger

    ''' <summary>
    ''' Services are resolved from the Ninject kernel during Init, so every handler that runs later
    ''' in the lifecycle can use them.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        _loyaltyPointsSerice = Kernel.Get(Of LoyaltyPointsService)()
        _userSessionService = Kernel.Get(Of IUserSessionService)()
        _loyaltyRewardShopService = Kernel.Get(Of ILoyaltyRewardService)()
        _clientApplicationConfigurationService = Kernel.Get(Of IClientApplicationConfigurationService)()
        _internetTicketingConfigurationService = Kernel.Get(Of IInternetTicketingConfigurationService)()
        _loyaltyMemberCacheService = Kernel.Get(Of ILoyaltyMemberCacheService)()
        _loyaltyPreferenceService = Kernel.Get(Of ILoyaltyPreferenceService)()
        _authenticationService = Kernel.Get(Of IAuthenticationService)()
        _formattingService = Kernel.Get(Of IFormattingService)()
        _userLanguageService = Kernel.Get(Of IUserLanguageService)()
        _restLoyaltyService = Kernel.Get(Of IRestLoyaltyService)()
        _logger = Kernel.Get(Of Vista.Web.ILogger)()
    End Sub

#End Region


    ''' <summary>
    ''' Runs on every request, postbacks included: the order must load first, or the page throws.
    ''' The class-level values are then rebuilt every time, while labels and dropdown items are
    ''' filled only on the first load, so postbacks do not add the cinema items a second time.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        If (Not GetOrder) Then Throw New Exception("Failed to load order")

        InitClassLevelVariables()

        'Only execute this code one time when page first loads
        If Not IsPostBack Then

            InitLang()

            LoadRedemption()
        End If

        ' Taking the delegate off before adding it leaves ibtnConfirm_Click attached once next to
        ' the Handles clause, so a single click does not run the purchase twice.
        RemoveHandler ibtnConfirm.Click, AddressOf ibtnConfirm_Click
        AddHandler ibtnConfirm.Click, AddressOf ibtnConfirm_Click
    End Sub

#Region "Populate The Form"

    ''' <summary>
    ''' Fills the confirmation form from the item fields and the loaded order. Any exception is
    ''' logged and the rest of the form is left as it stood when the exception occurred.
    ''' </summary>
    Private Sub LoadRedemption()

        Dim blnHasError As Boolean

        Try

            'call the db and get the redemption (points) infomation 
            If mstrItemName <> "" Then
                lblItemValue.Text = Server.HtmlEncode(mstrItemName)
            End If
            If mstrPointsCost <> "" Then
                'format points cost
                lblPointsCodeValue.Text = _formattingService.FormatLtyPoints(CDec(CDbl(mstrPointsCost)), Nothing, False)
            End If

            ' The balance comes from the order's member data, so it is the balance before the
            ' purchase; ibtnConfirm_Click replaces it after a successful purchase.
            lblRemainingPointsValue.Text = _loyaltyPointsSerice.GetDefaultPointsBalanceFormatted(mobjOrder.LoyaltyMemberData)

            ' The site list is the member's preferred cinemas, minus those the client
            ' configuration says to hide.
            _loyaltyCinemas = _loyaltyPreferenceService.GetPreferredSiteList(_clientApplicationConfigurationService.LoyaltyCinemasToHide).ToList()
            
            Dim onlyAltLang As Boolean = _userLanguageService.IsAltLang()

            ' Three cases: collected at one fixed cinema (label only), collected at a site the
            ' member picks (dropdown), or not collected (every pickup control hidden).
            If blIsCollected Then

                If mstrLimitToComplexId <> "" Then
                    ' Only possible to collect from one location
                    lblPickupLocationDetails.Text = Localisation.LoyaltyRewardShop.PickupLocationBlurb

                    If _loyaltyCinemas IsNot Nothing Then
                        For Each Cinema In _loyaltyCinemas
                            ' IDs are compared as strings. If no cinema matches the limit ID, the
                            ' location label stays empty.
                            If Cinema.ID = mstrLimitToComplexId Then
                                lblPickupLocationValue.Text = Cinema.GetPropertyInCorrectLang(onlyAltLang, Function(cu) cu.Name, Function(cv) cv.NameAlt)

                            End If
                        Next
                    End If

                    ddlCinemas.Visible = False
                Else
                    'item is collected but has no specific complex ID set
                    'so the user must choose a collection site

                    lblPickupLocationDetails.Text = Localisation.LoyaltyRewardShop.PickupLocationBlurb

                    If _loyaltyCinemas IsNot Nothing Then
                        ddlCinemas.Visible = True
                        Dim lcItem As ListItem
                        For Each Cinema In _loyaltyCinemas
                            ' Text is the cinema name in the current language; the value is the
                            ' cinema ID that ibtnConfirm_Click parses as an integer.
                            lcItem = New ListItem(Cinema.GetPropertyInCorrectLang(onlyAltLang, Function(cw) cw.Name, Function(cx) cx.NameAlt), Cinema.ID)
                            ddlCinemas.Items.Add(lcItem)

                        Next
                    Else
                        ddlCinemas.Visible = False
                    End If

                End If


            Else
                lblPickupLocationLabel.Visible = False
                lblPickupLocationDetails.Visible = False
                lblPickupLocationValue.Visible = False
                ddlCinemas.Visible = False
            End If
            ' The notes are HTML-encoded before display and shown only when non-empty.
            If mstrPickupNotes IsNot Nothing Then
                If mstrPickupNotes <> "" Then
                    lblCollectionInstructions.Text = Server.HtmlEncode(mstrPickupNotes)
                End If
            End If

            ' Clicking confirm clears any earlier message in the browser and shows the processing
            ' animation before the postback; cancel closes the popup window.
            ibtnConfirm.Attributes.Add("OnClick", "document.getElementById('lblMessage').innerHTML = '';HideShowLayer('ProcAnimation');")
            ibtnCancel.Attributes.Add("OnClick", "javascript:window.close();")

            If mblnIsKioskMode Then
                If ibtnKioskCancel IsNot Nothing Then
                    ibtnKioskCancel.Attributes.Add("OnClick", "return ReturnControlToKiosk();")
                End If
                ' In kiosk mode the confirm click gets a longer script that also toggles the
                ' confirmation, redeemed-item and button layers.
                ibtnConfirm.Attributes.Add("OnClick", "document.getElementById('lblMessage').innerHTML = '';HideShowLayer('ProcAnimation'); HideShowLayer('divRedeemConf'); HideShowLayer('divItemRedeemed'); HideShowLayer('divButtons');")
            End If

            ' Kiosk mode shows only the kiosk back button; the standard UI shows cancel and the
            ' close link instead.
            If mblnIsKioskMode Then
                ibtnKioskBack.Visible = True
                If ibtnKioskCancel IsNot Nothing Then
                    ibtnKioskCancel.Visible = False
                End If
                ibtnCancel.Visible = False
                lnkCloseWindow.Visible = False
            Else
                ibtnKioskBack.Visible = False
                If ibtnKioskCancel IsNot Nothing Then
                    ibtnKioskCancel.Visible = False
                End If
                ibtnCancel.Visible = True
                lnkCloseWindow.Visible = True
            End If

        Catch ex As Exception
            _logger.LogException(ex)
            blnHasError = True
        Finally

        End Try

    End Sub


    Private Sub InitClassLevelVariables()

        Try
            'Get the current language from the querystring
            mstrCurrentLang = Request.QueryString("visLang")
            ' Only "1" and "2" are accepted. A missing value or something like "3" becomes "1";
            ' any exception reading the query string also gives "1".
            If mstrCurrentLang = "" Or mstrCurrentLang Is Nothing Or (mstrCurrentLang <> "1" And mstrCurrentLang <> "2") Then
                mstrCurrentLang = "1"
            End If
        Catch
            mstrCurrentLang = "1"
        End Try
        ' The alternate language is switched on only when the language is "2".
        LanguageManager.UseAltLang = mstrCurrentLang <> "1"

        Try
            'init all the class level vars
            If IsPostBack = False Then

                mstrItemGroup = visUtilities.Nz(Request.Params("txtItemGroup"), "")
                mstrItemClass = visUtilities.Nz(Request.Params("txtItemClass"), "")
                mstrItemCode = visUtilities.Nz(Request.Params("txtItemCode"), "")
                mstrItemName = visUtilities.Nz(Request.Params("txtItemName"), "")

                ' A missing parameter gives False, but text that is not a boolean throws. The
                ' Catch then sets mblnHasError, and the fields after this line keep their
                ' defaults.
                blIsCollected = Convert.ToBoolean(Request.Params("txtIsCollected"))

                mstrRecognitionId = visUtilities.Nz(Request.Params("txtRecogId"), "")
                mstrPointsCost = visUtilities.Nz(Request.Params("txtPointsCost"), "")
                mstrLimitToComplexId = visUtilities.Nz(Request.Params("txtLimitToComplexId"), "")
                mstrPickupNotes = visUtilities.Nz(Request.Params("txtPickupNotes"), "")
                mstrPickupExpiry = visUtilities.Nz(Request.Params("txtPickupExpiry"), "")
                ' Both "y" and "Y" turn on kiosk mode; any other value, or none, gives "N".
                mblnIsKioskMode = visUtilities.Nz(Request.Params("txtIsKioskMode"), "N").ToString().ToUpper() = "Y"
                mstrQtyRemainingLabelId = visUtilities.Nz(Request.Params("txtQtyRemainingLabelId"), "")


                'Build the hidden form fields
                txtItemGroup.Value = mstrItemGroup
                txtItemClass.Value = mstrItemClass
                txtItemCode.Value = mstrItemCode
                txtItemName.Value = mstrItemName
                txtIsCollected.Value = blIsCollected.ToString()
                txtRecogId.Value = mstrRecognitionId
                txtPointsCost.Value = mstrPointsCost
                txtLimitToComplexId.Value = mstrLimitToComplexId
                txtPickupNotes.Value = mstrPickupNotes
                ' The raw parameter is stored rather than the boolean, so the postback branch
                ' re-applies the same "Y" test.
                txtIsKioskMode.Value = visUtilities.Nz(Request.Params("txtIsKioskMode"), "N")
                txtQtyRemainingLabelId.Value = mstrQtyRemainingLabelId
                
            Else
                ' ok, check if post back from postback (i.e. from ibtnConfirm),then populate the class level vars from 
                mblnIsKioskMode = visUtilities.Nz(txtIsKioskMode.Value, "N").ToString().ToUpper() = "Y"
                mstrItemGroup = txtItemGroup.Value
                mstrItemClass = txtItemClass.Value
                mstrItemCode = txtItemCode.Value
                mstrItemName = txtItemName.Value
                blIsCollected = Convert.ToBoolean(txtIsCollected.Value)
                mstrRecognitionId = txtRecogId.Value
                mstrPointsCost = txtPointsCost.Value
                mstrLimitToComplexId = txtLimitToComplexId.Value
                mstrPickupNotes = txtPickupNotes.Value
                mstrPickupExpiry = txtPickupExpiry.Value
                mstrQtyRemainingLabelId = txtQtyRemainingLabelId.Value
                
                'could store these in viewstate but easier to store in     hidden fields
            End If

        Catch ex As Exception
            mblnHasError = True
        End Try

        ' Image paths get a "Lang2/" folder only for the alternate language.
        mstrImageURLDir = String.Empty
        If mstrCurrentLang <> "1" Then
            mstrImageURLDir &= "Lang2/"
        End If

    End Sub

    ''' <summary>
    ''' Sets the localised static text on the first load. It runs before LoadRedemption, so any item
    ''' added here comes ahead of the cinema items.
    ''' </summary>
    Private Sub InitLang()

        lblRedeemConfTitle.Text = Localisation.LoyaltyRewardShop.ConfirmationTitle

        lblRedeemConfDetails.Text = Localisation.LoyaltyRewardShop.ConfirmationBlurb

        lblItemLabel.Text = Localisation.LoyaltyRewardShop.Item
        lblPointsCodeLabel.Text = Localisation.LoyaltyRewardShop.PointsCost
        lblRemainingPointsLabel.Text = Localisation.LoyaltyRewardShop.ConfirmationPointsBalance
        lblPickupLocationLabel.Text = Localisation.LoyaltyRewardShop.PickupLocation
        ' The expiry label is shown, HTML-encoded, only when the expiry is not blank.
        If Not String.IsNullOrWhiteSpace(mstrPickupExpiry) Then
            lblRewardPickupExpiry.Text = Server.HtmlEncode(mstrPickupExpiry)
        Else
            lblRewardPickupExpiry.Visible = False
        End If

        lnkCloseWindow.InnerText = String.Empty

        ibtnConfirm.Text = Localisation.LoyaltyRewardShop.ConfirmButton
        ibtnCancel.Text = Localisation.LoyaltyRewardShop.CancelButton

        If mblnIsKioskMode Then
            ' Both kiosk buttons start with the Cancel text; after a successful purchase
            ' ibtnKioskBack switches to the KioskBack text.
            ibtnKioskCancel.Text = Localisation.LoyaltyRewardShop.CancelButton

            ibtnKioskBack.Text = Localisation.LoyaltyRewardShop.CancelButton
        End If

        ' The prompt item is added with no separate value, so its value is its text. If the member
        ' submits with it selected, the value fails the integer parse in ibtnConfirm_Click and the
        ' pickup-location-required message is shown.
        If blIsCollected AndAlso mstrLimitToComplexId = "" Then
            'item is collected but has no specific complex ID set
            'so the user must choose a collection site
            ddlCinemas.Items.Add(Localisation.LoyaltyRewardShop.PickupLocation)
        End If
    End Sub

    Private Sub ibtnConfirm_Click(sender As Object, e As EventArgs) Handles ibtnConfirm.Click
        Try
            ' The posted value is read straight from the form by the control's UniqueID. It is
            ' blank when the dropdown was hidden, which leaves loyaltyCinemaId as Nothing.
            Dim cinemaIdString = Request.Form(ddlCinemas.UniqueID)
            Dim loyaltyCinemaId As Integer?
            If (Not String.IsNullOrWhiteSpace(cinemaIdString)) Then
                Dim parsedCinemaId As Integer
                ' Text that is not an integer, such as the prompt item's label, stops the
                ' purchase; the message is shown after an 800 ms pause.
                If (Not Int32.TryParse(cinemaIdString, parsedCinemaId)) Then
                    System.Threading.Thread.Sleep(800)
                    lblMessage.Text = Localisation.LoyaltyRewardShop.PickupLocationRequired
                    Exit Sub
                Else
                    loyaltyCinemaId = parsedCinemaId
                End If
            End If

            ' An empty or non-numeric recognition id throws here, and the Catch shows the
            ' unexpected-error message.
            Dim recognitionId = Int32.Parse(mstrRecognitionId)

            Dim userSessionID As String = _userSessionService.GetUserSessionId()

            Dim strOutcome As String = "NOK"

            ' A fresh order is loaded so the shop helper works from the member data as it is now.
            Dim webClientOrder = visUtilities.GetOrder(userSessionID, strOutcome)

            If webClientOrder Is Nothing Or strOutcome <> "OK" Then
                Throw New Exception("webClientOrder is null or outcome not OK: " & strOutcome)
            End If

            Dim loyaltyRewardShopHelper = New Helpers.LoyaltyRewardShopHelper(_loyaltyRewardShopService, _loyaltyPreferenceService, _clientApplicationConfigurationService, _loyaltyPointsSerice, _userLanguageService, webClientOrder.LoyaltyMemberData, _internetTicketingConfigurationService, _formattingService)

            ' Builds the reward shop model so the page can check that the recognition is still
            ' offered before buying. If it is missing, the localised exception text is replaced by
            ' UnexpectedError in the Catch.
            Dim shop = loyaltyRewardShopHelper.BuildViewModel

            Dim rewardRecognition = shop.AllManualRecognitions.FirstOrDefault(Function(r) r.ManualRecognition.Id = recognitionId)

            If rewardRecognition Is Nothing Then
                Throw New Exception(Localisation.LoyaltyRewardShop.UnavilableError)
            End If

            Dim cinemaViewModel As ViewModels.LoyaltyRewardShopViewModel.CinemaViewModel = Nothing
            If (loyaltyCinemaId.HasValue()) Then
                cinemaViewModel = shop.Cinemas.FirstOrDefault(Function(c) c.LoyaltyCinema.ID = loyaltyCinemaId.Value.ToString())
            End If

            Dim emailData As New ManualRewardPurchaseConfirmationEmailData()
            emailData.IsAltLang = _userLanguageService.IsAltLang()

            ' Exactly one unit is bought. The membership id comes from the order loaded in
            ' Page_Load, and the cinema id is Nothing for rewards with no site choice.
            Dim purchaseManualRewardResponse As PurchaseManualRewardResponse = _loyaltyRewardShopService.PurchaseManualReward(New PurchaseManualRewardRequest() With {.LoyaltyCinemaId = loyaltyCinemaId, .MembershipId = mobjOrder.LoyaltyMemberData.MemberID, .UserSessionId = userSessionID, .Quantity = 1, .RecognitionId = recognitionId, .EmailData = emailData})

            ' The local user is refreshed whenever the response carries an updated member, even
            ' when the purchase did not succeed.
            If (purchaseManualRewardResponse.UpdatedMember IsNot Nothing) Then
                _authenticationService.RefreshLocalUser(purchaseManualRewardResponse.UpdatedMember)
            End If

            If purchaseManualRewardResponse.PurchaseSuccessful Then
                ' The member is fetched again, so the balance shown reflects the points just
                ' spent.
                Dim loyaltyMember = _restLoyaltyService.GetMember(userSessionID).LoyaltyMember
                    lblRemainingPointsValue.Text = _loyaltyPointsSerice.GetDefaultPointsBalanceFormatted(loyaltyMember)

                    'trigger a client side event to update the parent window with the new points balance
                    'but only if this is the standard UI (it is handled before redirect with kiosk mode cookies)
                    If Not mblnIsKioskMode Then
                    ' Both values are JavaScript-string-encoded, so quotes in the balance, date or
                    ' label id cannot break the string literals passed to the opener window's
                    ' functions.
                    RegisterStartupScript("LtyPointsUpdateScript", "<script language='javascript'>opener.UpdateMemberPointsTotal('" & System.Web.HttpUtility.JavaScriptStringEncode(lblRemainingPointsValue.Text) & "', '" & System.Web.HttpUtility.JavaScriptStringEncode(visUtilities.GetHistoricalDate(Now(), mstrCurrentLang) & " " & visUtilities.FormatTime(Now())) & "');</script>")
                    RegisterStartupScript("LtyRedeemedItemQtyUpdateScript", "<script language='javascript'>opener.UpdateRedeemedItemQtyTotal('" & System.Web.HttpUtility.JavaScriptStringEncode(mstrQtyRemainingLabelId) & "');</script>")
                End If


                ' After a success the confirm and cancel buttons are hidden. The page is then left
                ' through the kiosk back button or, in the standard UI, the close link.
                ibtnConfirm.Visible = False
                ibtnCancel.Visible = False

                If mblnIsKioskMode Then
                    lnkCloseWindow.Visible = False
                    ibtnKioskBack.Visible = True
                    ibtnKioskCancel.Visible = False
                Else
                    lnkCloseWindow.Visible = True
                    ibtnKioskBack.Visible = False
                End If

                lblMessage.Text = Localisation.LoyaltyRewardShop.RedemptionSuccessfulMessage

                ibtnKioskBack.Text = Localisation.LoyaltyRewardShop.KioskBack
            Else
                ' The failure flags are checked in this order. No-longer-available and not-found
                ' show the same message; any other failure shows the generic error.
                If purchaseManualRewardResponse.InsufficientPoints Then
                    lblMessage.Text = Localisation.LoyaltyRewardShop.InsufficientPointsError
                Else
                    If purchaseManualRewardResponse.RecognitionNoLongerAvailable Then
                        lblMessage.Text = Localisation.LoyaltyRewardShop.UnavilableError
                    Else
                        If purchaseManualRewardResponse.RecognitionNotFound Then
                            lblMessage.Text = Localisation.LoyaltyRewardShop.UnavilableError
                        Else
                            lblMessage.Text = Localisation.LoyaltyRewardShop.UnexpectedError
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            _logger.LogException(ex)
            lblMessage.Text = Localisation.LoyaltyRewardShop.UnexpectedError
        End Try
    End Sub

#End Region

#Region "GetOrder  Build Voucher Form"

    ''' <summary>
    ''' The result is set in Finally from mblnHasError; each Exit Try jumps there. A blank session
    ''' id or a missing or non-OK order is logged through ClientErrorMgr, with className in the
    ''' source text, and the function returns False.
    ''' </summary>
    Private Function GetOrder() As Boolean

        Try
            '   update order with the current discount items - called twice by design
            'Get the current user session 
            Dim strUserSessionID As String = visUtilities.GetUserSessionID(Me.Context)

            If Trim(strUserSessionID) = "" Then
                Call Vista.Connect.WebClient.DataServices.ClientErrorMgr(-1, "Customer ID cannot be resolved, therefore could not make an order for this customer as could not uniquely identify them. This should not happen, potentially someone trying to hack the site, so catch here.", className & " - GetOrder", visUtilities.GetDBAppId())
                mblnHasError = True
                Exit Try
            End If

            Dim strOutcome As String

            mobjOrder = visUtilities.GetOrder(strUserSessionID, strOutcome)

            If mobjOrder Is Nothing Or strOutcome <> "OK" Then
                Call Vista.Connect.WebClient.DataServices.ClientErrorMgr(-1, "There was a problem getting your local order.", className & " - GetOrder", visUtilities.GetDBAppId())
                mblnHasError = True
                Exit Try
            End If

        Catch ex As Exception
            mblnHasError = True
            Call Vista.Connect.WebClient.DataServices.ClientErrorMgr(-1, "Error retrieving order data" & ex.Message.ToString, className & " - GetOrder", visUtilities.GetDBAppId())
        Finally
            If mblnHasError Then
                GetOrder = False
            Else
                GetOrder = True
            End If
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Builds the kiosk rewards URL with the member's card number and password URL-encoded, adds
    ''' visLang only for language "2", then redirects.
    ''' </summary>
    Private Sub ibtnKioskBack_Click(sender As Object, e As EventArgs) Handles ibtnKioskBack.Click

        Dim sb As New StringBuilder()
        sb.Append("./visLtyPurchaseRewardsKiosk.aspx?visMbrCardNo=")
        sb.Append(Server.UrlEncode(mobjOrder.LoyaltyMemberData.CardNumber))
        sb.Append("&visMbrPass=")
        sb.Append(Server.UrlEncode(mobjOrder.LoyaltyMemberData.Password))

        If mstrCurrentLang = "2" Then
            sb.Append("&visLang=" + mstrCurrentLang)
        End If

        Response.Redirect(sb.ToString)

    End Sub

    ''' <summary>
    ''' Handles PreLoad, but nothing is done here.
    ''' </summary>
    Private Sub Page_PreLoad(sender As Object, e As System.EventArgs) Handles Me.PreLoad


    End Sub

#Region " Page Cleanup "

	''' <summary>
	''' Handles Unload, but nothing is done here.
	''' </summary>
	Private Sub Page_Unload(sender As Object, e As System.EventArgs) Handles Me.Unload


        End Sub

#End Region

    ''' <summary>
    ''' LoadRedemption checks this button for Nothing before it sets the button's script or
    ''' visibility.
    ''' </summary>
    Public WithEvents ibtnKioskCancel As LinkButton
End Class
