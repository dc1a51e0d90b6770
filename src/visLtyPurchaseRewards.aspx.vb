Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Vista.Connect.WebClient
Imports norraNix.Helpers
Imports Vista.Loyalty.Interpreter
Imports Vista.Connect.Services
Imports InternetTicketing.Domain.Services
Imports InternetTicketing.Infrastructure.Localisation
Imports Vista.Connect.Domain
Imports Vista.Connect.Configuration
Imports Ninject
Imports InternetTicketing.Infrastructure.Security
Imports Vista.Web
Imports System.Configuration
Imports InternetTicketing.Infrastructure.Routing
Partial Public Class visLtyPurchaseRewardsKiosk
    Inherits System.Web.UI.Page

    Private _loyaltyRewardShopService As ILoyaltyRewardService
    Private _loyaltyPreferenceService As ILoyaltyPreferenceService
    Private _userlanguageService As IUserLanguageService

    Private _clientApplicationConfigurationService As IClientApplicationConfigurationService
    Private _internetTicketingConfigurationService As IInternetTicketingConfigurationService

    Private _loyaltyPointsService As LoyaltyPointsService
    Private _formattingService As IFormattingService
    Private _loyaltyCommunicationSettings As ILoyaltyCommunicationSettings
    Private _logger As Vista.Web.ILogger
    Private _ViewModel As norraNix.ViewModels.LoyaltyRewardShopViewModel
    Public Property ViewModel() As norraNix.ViewModels.LoyaltyRewardShopViewModel
        Get
            Return _ViewModel
        End Get
        Set(value As norraNix.ViewModels.LoyaltyRewardShopViewModel)
            _ViewModel = value
        End Set
    End Property

    Const className As String = "visLtyPurchaseRewards" 'Used by logging

    ''' <summary>
    ''' Holds "1" for the default language or "2" for the alternate one; InitClassLevelVariables
    ''' forces every other query-string value back to "1", and the binding handlers use it to choose
    ''' between the plain and "Alt" columns.
    ''' </summary>
    Dim mstrCurrentLang As String
    Dim mobjOrder As Order

    'Used when iterating through the datasource to get the correct styles for each row
    Dim mintCurrentConcRow As Integer = 0
    ''' <summary>
    ''' Counts the reward groups bound so far, so the first group's table is shown and later ones
    ''' are hidden; it is never reset, which relies on rptRewardGroups being bound once per request.
    ''' </summary>
    Dim mintCurrentGroupRow As Integer = 0

    ''' <summary>
    ''' Distinct recognition type names in the order they are first met while LoadRewards walks the
    ''' recognitions; its Count decides whether group headers and switch buttons are rendered at
    ''' all.
    ''' </summary>
    Dim mlstRecogTypes As ArrayList

    'Associates the RecogType with the HTML Table ID (for client-side JS
    Dim mhstRewardTableIDs As Hashtable
    ''' <summary>
    ''' Set by GetOrder when the session user or the order cannot be resolved; once True it stays
    ''' True for the rest of the request and makes GetOrder return False.
    ''' </summary>
    Dim mblnUnexpectedErr As Boolean

    Dim mblnIsKioskMode As Boolean
    ''' <summary>
    ''' Card number and password taken straight from the query string; Nz turns a missing value into
    ''' an empty string so Page_Load can compare without null checks.
    ''' </summary>
    Dim mstrKioskMbrCardNo, mstrKioskMbrPass As String
    ''' <summary>
    ''' Empty for the default language and "Lang2" otherwise; it is passed as the language argument
    ''' when building kiosk image paths.
    ''' </summary>
    Private language As String

    ''' <summary>
    ''' Runs from Page_Init before InitLang and GetOrder, so the language flag and the table-ID map
    ''' exist before any control text is set or any repeater is bound.
    ''' </summary>
    Private Sub InitClassLevelVariables()
        'Language initialisation
        Try
            mstrCurrentLang = Request.QueryString("visLang") 'can be null, or "1". "1" = Lang 1 = default lang,  2 = Lang 2 = alt lang
            ' Any value other than "1" or "2" falls back to the default, so visLang=3 or a missing
            ' visLang both give "1".
            If mstrCurrentLang = "" Or mstrCurrentLang Is Nothing Or (mstrCurrentLang <> "1" And mstrCurrentLang <> "2") Then
                mstrCurrentLang = "1"
            End If
        Catch
            mstrCurrentLang = "1"
        End Try


        ' Both parameters must be present; a request with only visMbrCardNo gives False, while the
        ' card and password strings below still default to empty.
        mblnIsKioskMode = (Request.QueryString("visMbrCardNo") IsNot Nothing) And (Request.QueryString("visMbrPass") IsNot Nothing)
        mstrKioskMbrCardNo = visUtilities.Nz(Request.QueryString("visMbrCardNo"), "")
        mstrKioskMbrPass = visUtilities.Nz(Request.QueryString("visMbrPass"), "")

        Vista.Web.Language.LanguageManager.UseAltLang = (mstrCurrentLang <> "1") 'sets the flag in the application-wide language manager used to set the selected language

        language = String.Empty
        ' For example visLang=2 gives "Lang2", and visLang=1 leaves language empty.
        If mstrCurrentLang <> "1" Then
            language = "Lang2"
        End If

        ' A new map per request; rptRewardGroups_ItemDataBound fills it and
        ' rptRewardGroupButtons_ItemDataBound reads it back.
        mhstRewardTableIDs = New Hashtable
    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' All services are resolved from the dependency kernel here, before the Try, so a
        ' resolution failure surfaces as an ordinary page exception rather than passing through
        ' the logging block below.
        _loyaltyPointsService = DependencyModule.Kernel.[Get](Of LoyaltyPointsService)()
        _userlanguageService = DependencyModule.Kernel.[Get](Of IUserLanguageService)()
        _loyaltyRewardShopService = DependencyModule.Kernel.[Get](Of ILoyaltyRewardService)()
        Dim formsAuthentication As IFormsAuthentication = DependencyModule.Kernel.[Get](Of IFormsAuthentication)()
        _loyaltyPreferenceService = DependencyModule.Kernel.[Get](Of ILoyaltyPreferenceService)()

        _internetTicketingConfigurationService = DependencyModule.Kernel.[Get](Of InternetTicketing.Domain.Services.IInternetTicketingConfigurationService)()

        _clientApplicationConfigurationService = DependencyModule.Kernel.[Get](Of IClientApplicationConfigurationService)()
        _formattingService = DependencyModule.Kernel.[Get](Of IFormattingService)()

        _loyaltyCommunicationSettings = DependencyModule.Kernel.[Get](Of ILoyaltyCommunicationSettings)()
        _logger = DependencyModule.Kernel.[Get](Of Vista.Web.ILogger)()
        ' Any failure while setting up language or order is logged and rethrown, so the request
        ' fails instead of rendering a half-built page.
        Try
            'Init public variables that are derived from config
            InitClassLevelVariables()

            'Always initialise the language as we could be coming back from any screen
            InitLang()
            ' The Boolean result is ignored here; Page_Load instead checks whether mobjOrder was
            ' set and shows the generic error when it was not.
            GetOrder()
        Catch ex As Exception
            _logger.LogException(ex)

            Throw
        End Try
    End Sub


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        System.Threading.Thread.Sleep(100) 'Stops javascript running too early when page load is triggered from the bannerTI menu.

        ' Kiosk Screen mode - allow the user to redeem and cancel - NOT to go back. When "Kiosk Mode":
        ' - ViewWalletContents (the page accepts a query parameter to determine this) SHOULD perform a Validation with the kiosk member
        ' - the hyperlinks to each reward redemption will call a simpler redemption routine (eg: reload the member, perform a kiosk redemption)
        txtIsKioskMode.Value = "Y"
        ' The page always runs in kiosk form: the hidden flag is set to "Y" and the cancel button
        ' is shown on every load, whatever the query string held.
        ibtnKioskCancel.Visible = True

        ibtnKioskCancel.Attributes.Add("OnClick", "return ReturnControlToKiosk();") 'cancel button
        ibtnKioskErrorCancel.Attributes.Add("OnClick", "return ReturnControlToKiosk();") 'cancel button

        'ValidateLoyaltyMember must come first on the page load. 
        'It gets the rewards and balances from the loyalty sales server.
        Dim mbrNos(0) As String
        ' The first entry is always the card number from the query string, even when empty, in
        ' which case validation is expected to return no member data.
        mbrNos(0) = mstrKioskMbrCardNo

        If visConfigSettings.RestrictLoyaltyToDefaultClub Then
            ' With the default-club restriction on, the array grows from one to two entries, for
            ' example [typed card number, default club ID]; Preserve keeps the card number at
            ' index 0.
            ReDim Preserve mbrNos(1)
            mbrNos(1) = visConfigSettings.LoyaltyDefaultClubID
        End If

        ' GetOrder in Page_Init leaves mobjOrder as Nothing when the session or order cannot be
        ' resolved, so the page stops here before calling into the order.
        If mobjOrder Is Nothing Then
            DisplayError(InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.UnexpectedPageError)
            Exit Sub
        End If

        ' The client class is copied from application settings onto the order each time, just
        ' before the member is validated.
        mobjOrder.ClientClass = ConfigurationManager.AppSettings("ClientClass")
        Dim defaultLoyaltyMemberIndex As Integer
        ' Kiosk-mode validation loads the member's data onto mobjOrder.LoyaltyMemberData; the
        ' password check and LoadRewards below both depend on that property afterwards.
        mobjOrder.ValidateLoyaltyMember(Vista.Connect.WebClient.Order.ValidateLoyaltyMemberMode.Kiosk,
                                        mbrNos,
                                        defaultLoyaltyMemberIndex,
                                        _loyaltyCommunicationSettings.LoyaltyViaSalesServer,
                                        _loyaltyCommunicationSettings.LoyaltyLocalSettings,
                                        True,
                                        visUtilities.GetUserLoyaltyID(Context),
                                        Nothing)

        'Now validate against what they actually typed in - force an error so that they can retry it.
        'Notes:
        ' - the error message returned by VSP will not be relevant here...

        If Not mobjOrder.LoyaltyMemberData Is Nothing Then

            'OK the card number is valid - is the password correct??
            If mobjOrder.LoyaltyMemberData.Password <> mstrKioskMbrPass Then
                ' Clearing the member data means nothing later in the request treats the member as
                ' validated; the page shows the credentials error and LoadRewards never runs.
                mobjOrder.LoyaltyMemberData = Nothing
                DisplayError(InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.KioskInvalidCredentials)
                Exit Sub
            End If
        Else
            DisplayError(InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.KioskInvalidCredentials)
            Exit Sub
        End If


        LoadRewards()

    End Sub
    ''' <summary>
    ''' Control texts are set only on the first request; on postbacks the labels and buttons keep
    ''' their text through view state.
    ''' </summary>
    Private Sub InitLang()

        If Not IsPostBack Then
            lblHeader.Text = InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.KioskTitle
            lblDetails.Text = InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.KioskBlurb
            ibtnKioskCancel.Text = InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.CancelButton
            ibtnKioskErrorCancel.Text = InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.CancelButton
            ibtnKioskCancel.Text = InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.CancelButton
            ibtnKioskErrorCancel.Text = InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.CancelButton

        End If
    End Sub

    ''' <summary>
    ''' Turns the view model's manual recognitions into a DataSet of three tables (groups by
    ''' recognition type, item classes per type, recognitions per type and class), links them with
    ''' two relations and binds the nested repeaters; any failure is logged and replaced by the
    ''' generic error panel.
    ''' </summary>
    Private Sub LoadRewards()
        Dim blnUnexpectedError As Boolean

        Dim dataset As DataSet
        Dim itemClasses As DataTable
        Dim itemGroups As DataTable
        Dim recognitions As DataTable
        Dim r As DataRow


        Dim strRecogType As String = ""
        Dim strRecogTypeAlt As String = ""
        Dim strItemClass As String = ""
        Dim strItemClassName As String = ""
        Dim strItemClassNameAlt As String = ""

        Dim relFields1(), relFields2() As DataColumn


        Dim itemClassRecogs As ArrayList

        Try
            'First find the details of the member that is logged on so we can find out the household if it is a club member
            If mobjOrder Is Nothing Then
                ' A second chance to load the order when it is missing; the thrown exception is
                ' caught by this method's own Catch and ends in the generic error message.
                If Not GetOrder() Then Throw New ApplicationException("Order null in RewardsShop")
            End If

            If mobjOrder.LoyaltyMemberData Is Nothing Then
                Throw New Exception("LoyaltyMember null in RewardsShop")
            End If


            ' The helper receives the validated member together with the services, and
            ' BuildViewModel supplies the recognitions, lookup lists, balances and formatted times
            ' used below.
            Dim loyaltyShopHelper As New Helpers.LoyaltyRewardShopHelper(_loyaltyRewardShopService, _loyaltyPreferenceService, _clientApplicationConfigurationService, _loyaltyPointsService, _userlanguageService,
                                                                                mobjOrder.LoyaltyMemberData, _internetTicketingConfigurationService, _formattingService)
            ViewModel = loyaltyShopHelper.BuildViewModel()
            If ViewModel.DefaultBalanceType Is Nothing Then
                ' A missing default balance type is only logged; the page still renders, using
                ' whatever CurrentBalance the view model holds.
                _logger.LogMessage("No default balance type available for membership" & mobjOrder.LoyaltyMemberData.MemberID)
            End If

            dataset = New DataSet

            'First create a datatable for the group
            itemGroups = New DataTable("ItemGroups")
            ' Columns added by name only are String columns, so every value stored in these tables
            ' is converted to text and has to be converted back (Convert.ToDecimal, CDec,
            ' Convert.ToBoolean) when it is read.
            itemGroups.Columns.Add("RecogType")
            itemGroups.Columns.Add("RecogTypeAltLang")


            'Then a datatable for the item classes within the user groups
            itemClasses = New DataTable("ItemClasses")
            itemClasses.Columns.Add("RecogType")
            itemClasses.Columns.Add("RecogTypeAltLang")
            itemClasses.Columns.Add("ItemClass")
            itemClasses.Columns.Add("ItemClassName")
            itemClasses.Columns.Add("ItemClassNameAlt")


            'Create a recognitions table from the dataset
            recognitions = New DataTable("Recognitions")
            recognitions.Columns.Add("RecogID")
            recognitions.Columns.Add("RecogType")
            recognitions.Columns.Add("RecogTypeAltLang")
            recognitions.Columns.Add("Name")
            recognitions.Columns.Add("Description")
            recognitions.Columns.Add("PointsCost")
            recognitions.Columns.Add("ImageName")
            recognitions.Columns.Add("DisplayRecognition")
            recognitions.Columns.Add("ItemGroup")
            recognitions.Columns.Add("ItemClass")
            recognitions.Columns.Add("ItemClassName")
            recognitions.Columns.Add("ItemClassNameAlt")
            recognitions.Columns.Add("ItemNumber")
            recognitions.Columns.Add("QtyToTake")
            recognitions.Columns.Add("QtyEarned")
            recognitions.Columns.Add("ExpiryDateFormatted")
            recognitions.Columns.Add("CollectionInstructions")
            recognitions.Columns.Add("CollectionInstructionsAlt")
            recognitions.Columns.Add("QuantityRemainingFormatted")
            recognitions.Columns.Add("TotalTaken")
            recognitions.Columns.Add("LimitPerMember")
            recognitions.Columns.Add("IsCollected")
            recognitions.Columns.Add("LimitToComplexId")
            recognitions.Columns.Add("PickupExpiry")
            recognitions.Columns.Add("PickupNotes")
            recognitions.Columns.Add("UnlimitedReward")


            'Iterate through the recognitions list and add them to the recognitions table
            mlstRecogTypes = New ArrayList()
            itemClassRecogs = New ArrayList

            ' Each recognition adds one row to Recognitions, and at most one row each to
            ' ItemGroups and ItemClasses, depending on whether its type, or its type and class
            ' pair, has been seen before.
            For Each manualRecognition In ViewModel.AllManualRecognitions
                r = recognitions.NewRow

                ' The recognition type, item class and item group are matched by name or code; if
                ' any lookup finds nothing, FirstOrDefault returns Nothing, the next member access
                ' throws, and the Catch shows the generic error for the whole page.
                Dim recogType = ViewModel.AllRecognitionTypes.FirstOrDefault(Function(rt) rt.Name = manualRecognition.ManualRecognition.RecognitionTypeName)
                Dim itemClass = ViewModel.AllItemClasses.FirstOrDefault(Function(ic) ic.Code = manualRecognition.ManualRecognition.Item.ItemClassCode)
                Dim itemGroup = ViewModel.AllItemGroups.FirstOrDefault(Function(ig) ig.Name = itemClass.ItemGroupName)

                strRecogType = recogType.Name
                strRecogTypeAlt = recogType.NameAlt
                strItemClass = itemClass.Code
                strItemClassName = itemClass.Name
                strItemClassNameAlt = itemClass.NameAlt

                'Do Recognitions
                r.Item("RecogID") = CInt(manualRecognition.ManualRecognition.Id)
                r.Item("RecogType") = recogType.Name
                r.Item("RecogTypeAltLang") = recogType.NameAlt
                r.Item("Name") = manualRecognition.Name
                r.Item("Description") = manualRecognition.Description
                r.Item("PointsCost") = manualRecognition.ManualRecognition.PointsCost
                r.Item("ImageName") = manualRecognition.ManualRecognition.ImageName
                r.Item("DisplayRecognition") = manualRecognition.ManualRecognition.DisplayRecognition
                r.Item("ItemGroup") = itemGroup.Name
                r.Item("ItemClass") = itemClass.Code
                r.Item("ItemClassName") = itemClass.Name
                r.Item("ItemClassNameAlt") = itemClass.NameAlt
                r.Item("ItemNumber") = manualRecognition.ManualRecognition.Item.Code
                r.Item("QtyToTake") = manualRecognition.ManualRecognition.QuantityToTake
                r.Item("QtyEarned") = manualRecognition.ManualRecognition.QuantityEarned
                r.Item("ExpiryDateFormatted") = manualRecognition.ExpiryDateFormatted
                r.Item("QuantityRemainingFormatted") = manualRecognition.QuantityRemainingFormatted
                r.Item("TotalTaken") = manualRecognition.ManualRecognition.TotalTaken
                r.Item("LimitPerMember") = manualRecognition.ManualRecognition.LimitPerMember
                r.Item("IsCollected") = manualRecognition.ManualRecognition.IsCollected
                ' Always empty, so the LimitToComplexId hidden field on every reward is sent to
                ' the client as an empty value.
                r.Item("LimitToComplexId") = String.Empty
                r.Item("PickupExpiry") = manualRecognition.CollectionPeriodNotes
                r.Item("PickupNotes") = manualRecognition.CollectionNotes
                r.Item("UnlimitedReward") = manualRecognition.ManualRecognition.IsUnlimitedReward

                recognitions.Rows.Add(r)

                ' Keeps the recognition types unique, so ItemGroups has one row per type; the
                ' relation added later requires RecogType to be unique in the parent table and
                ' would throw on a duplicate.
                If mlstRecogTypes.IndexOf(strRecogType) = -1 Then  'Get all recog types
                    mlstRecogTypes.Add(strRecogType)

                    'Add relevant details to the item groups table
                    r = itemGroups.NewRow
                    r.Item("RecogType") = strRecogType
                    r.Item("RecogTypeAltLang") = strRecogTypeAlt
                    itemGroups.Rows.Add(r)
                End If

                ' The condition reads as "key not yet present"; the key joins type and class, for
                ' example type "Snacks" with class "DRK" gives "Snacks.DRK", so the same class
                ' under two types yields two rows.
                If Not itemClassRecogs.IndexOf(strRecogType & "." & strItemClass) <> -1 Then 'Don't add any duplicates
                    itemClassRecogs.Add(strRecogType & "." & strItemClass)

                    'Add relevant details to the item classes tables
                    r = itemClasses.NewRow
                    r.Item("RecogType") = strRecogType
                    r.Item("RecogTypeAltLang") = strRecogTypeAlt
                    r.Item("ItemClass") = strItemClass
                    r.Item("ItemClassName") = strItemClassName
                    r.Item("ItemClassNameAlt") = strItemClassNameAlt
                    itemClasses.Rows.Add(r)
                End If
            Next

            'Add recognitions and itemClasses tables to the dataset
            dataset.Tables.Add(recognitions)
            dataset.Tables.Add(itemClasses)
            dataset.Tables.Add(itemGroups)

            'Create parent-child relations on the itemGroups and itemClasses tables
            dataset.Tables("ItemGroups").ChildRelations.Add("ItemGroups", itemGroups.Columns("RecogType"), itemClasses.Columns("RecogType"))


            ' The composite key (RecogType, ItemClass) links each item class row to its
            ' recognitions, so a recognition appears only under the class of its own type.
            relFields1 = New DataColumn(1) {}
            relFields1(0) = itemClasses.Columns.Item("RecogType")
            relFields1(1) = itemClasses.Columns.Item("ItemClass")

            relFields2 = New DataColumn(1) {}
            relFields2(0) = recognitions.Columns.Item("RecogType")
            relFields2(1) = recognitions.Columns.Item("ItemClass")

            ' rptRewardCategories_ItemDataBound follows this relation by the name "ItemClasses" to
            ' get the rewards for one class within one type.
            dataset.Tables("ItemClasses").ChildRelations.Add("ItemClasses", relFields1, relFields2)

            'Bind the repeaters to the dataset
            rptRewardGroups.DataSource = dataset
            rptRewardGroups.DataMember = "ItemGroups"
            rptRewardGroups.DataBind()

            rptRewardGroupButtons.DataSource = dataset
            rptRewardGroupButtons.DataMember = "ItemGroups"
            rptRewardGroupButtons.DataBind()


            lblTime.Text = InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.TimeOfUpdate
            lblTimeValue.Text = ViewModel.TimeOfUpdateFormatted
            lblPointsBalance.Text = InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.PointsBalance
            lblPointsBalanceValue.Text = ViewModel.CurrentBalanceFormatted

        Catch ex As Exception
            _logger.LogException(ex)
            blnUnexpectedError = True
        Finally
            ' The error panel is shown from Finally, after the Catch has logged the exception, so
            ' that markup and logging happen in one place.
            If blnUnexpectedError Then
                DisplayError(InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.UnexpectedPageError)
            End If

            If Not dataset Is Nothing Then
                ' Disposing is done only after both repeaters have been bound; the repeater items
                ' have already been built by then.
                dataset.Dispose()
                dataset = Nothing
            End If

        End Try
    End Sub
    ''' <summary>
    ''' Hides every reward-related section and shows only the error block with its own cancel
    ''' button; callers exit right after calling it.
    ''' </summary>
    Private Sub DisplayError(ByVal ErrorMsg As String)
        rptRewardGroups.Visible = False
        tblMemberDetails.Visible = False
        divRewardGroupButtons.Visible = False
        divRewardCategory.Visible = False
        divError.Visible = True
        ibtnKioskErrorCancel.Visible = True
        lblErrorMsg.Text = ErrorMsg
    End Sub

    ''' <summary>
    ''' Runs once per recognition type; it then binds the nested item class repeater for that type
    ''' and attaches the handler that binds the rewards inside it.
    ''' </summary>
    Private Sub rptRewardGroups_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptRewardGroups.ItemDataBound
        Dim r As DataRowView = CType(e.Item.DataItem, DataRowView)

        Try
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                ' With a single type the table keeps its markup style, no table ID is recorded,
                ' and no category label is set, so the one group is shown without a header.
                If mlstRecogTypes.Count > 1 Then 'Only show the headers if multiple groups exist
                    Dim tblRewards As HtmlTable = CType(e.Item.FindControl("tblRewards"), HtmlTable)

                    ' For example, with three types the first table gets display block and is
                    ' recorded as the current table, and the other two get display none until a
                    ' group button is clicked.
                    If mintCurrentGroupRow = 0 Then
                        'Make the first row visible and set the style for all others to display:none
                        tblRewards.Style("display") = "block"

                        'Set the tableID in the hidden field to the first table (shown when page loads) so that the ShowHideElement() JS function will behave correctly
                        txtCurrentRewardGroupTableId.Value = tblRewards.ClientID

                        If mstrCurrentLang = "1" Then
                            Me.lblCategory.Text = e.Item.DataItem("RecogType").ToString
                        Else
                            Me.lblCategory.Text = e.Item.DataItem("RecogTypeAltLang").ToString
                        End If
                    Else
                        tblRewards.Style("display") = "none"
                    End If


                    ' Keyed by the type name; the keys stay unique because ItemGroups holds one
                    ' row per type, and Hashtable.Add would throw on a duplicate key.
                    mhstRewardTableIDs.Add(e.Item.DataItem("RecogType"), tblRewards.ClientID)

                End If

                If Not r Is Nothing Then
                    Dim rptRewardClasses As Repeater = CType(e.Item.FindControl("rptRewardCategories"), Repeater)

                    'hook up the event and bind the data...
                    AddHandler rptRewardClasses.ItemDataBound, AddressOf rptRewardCategories_ItemDataBound
                    ' The child view holds only the ItemClasses rows whose RecogType matches this
                    ' group's row.
                    rptRewardClasses.DataSource = r.CreateChildView("ItemGroups")
                    rptRewardClasses.DataBind()
                End If

                ' The counter moves on for every item or alternating item, even when headers are
                ' not shown, so only the first bound group is ever treated as the initial one.
                mintCurrentGroupRow += 1
            End If


        Catch ex As Exception
            _logger.LogMessage("Failed to bind reward group")
            _logger.LogException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates one link per recognition type that switches the visible reward table on the client;
    ''' when only one type exists the button area is hidden instead.
    ''' </summary>
    Private Sub rptRewardGroupButtons_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptRewardGroupButtons.ItemDataBound
        Try
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                If mlstRecogTypes.Count > 1 Then 'Only show the buttons to switch if multiple groups exist

                    'The hidden tableID is used to display all of the rewards in the relevant group
                    Dim TableID As String = CStr(mhstRewardTableIDs.Item(e.Item.DataItem("RecogType")))

                    Dim mstrRecogImg, strRecogType As String
                    Dim mlkbRewardGroup As LinkButton
                    If mstrCurrentLang = "1" Then
                        strRecogType = e.Item.DataItem("RecogType").ToString
                    Else
                        strRecogType = e.Item.DataItem("RecogTypeAltLang").ToString
                    End If

                    ' Spaces are removed from the type name, so a type called "Free Tickets" gives
                    ' an image named "RecogGroupFreeTickets.gif" in the kiosk image folder for the
                    ' current language.
                    mstrRecogImg = ContentDelivery.TicketingSiteImage("Kiosk", language, "RecogGroup" & e.Item.DataItem("RecogType").ToString.Replace(" ", "") & ".gif")

                    mlkbRewardGroup = CType(e.Item.FindControl("ibtnRewardGroup"), LinkButton)
                    mlkbRewardGroup.ID = "ibtnRewardGroup_" & e.Item.DataItem("RecogType").ToString

                    mlkbRewardGroup.Text = e.Item.DataItem("RecogType").ToString
                    ' The display name is JavaScript-encoded because it may hold quotes, while the
                    ' table ID comes from ASP.NET's generated client ID.
                    mlkbRewardGroup.Attributes.Add("onclick", "return ItemGroupClicked('" & TableID & "', '" & HttpUtility.JavaScriptStringEncode(strRecogType) & "');")

                    mlkbRewardGroup.Visible = True
                    ' Adding the link to divRewardGroupButtons moves it out of its repeater item,
                    ' so the buttons render together inside that div.
                    divRewardGroupButtons.Controls.Add(mlkbRewardGroup)

                    divRewardGroupButtons.Visible = True

                Else
                    divRewardGroupButtons.Visible = False
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Wired at runtime by rptRewardGroups_ItemDataBound; with no Catch here, an exception goes up
    ''' to that handler, which logs it as a failed reward group.
    ''' </summary>
    Private Sub rptRewardCategories_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs)
        Dim r As DataRowView = CType(e.Item.DataItem, DataRowView)

        Try
            Dim tblRewardItems As HtmlTable = CType(e.Item.FindControl("tblRewardItems"), HtmlTable)
            Dim lnkRewardCategory As HtmlAnchor = CType(e.Item.FindControl("lnkRewardCategory"), HtmlAnchor)

            If mstrCurrentLang = "1" Then
                lnkRewardCategory.InnerText = CStr(e.Item.DataItem("ItemClassName"))
            Else
                lnkRewardCategory.InnerText = CStr(e.Item.DataItem("ItemClassNameAlt"))
            End If

            'Setup the link and display for the rewardCategories
            lnkRewardCategory.HRef = "javascript:ShowHideElement('" & tblRewardItems.ClientID & "');"
            ' Every class's reward list starts expanded; only the group tables are hidden at
            ' first.
            tblRewardItems.Style("display") = "block"


            'Setup the repeater for the recognitions within the relevant group
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                If Not r Is Nothing Then
                    Dim rptRewards As Repeater = CType(e.Item.FindControl("rptRewards"), Repeater)

                    'hook up the event and bind the data...
                    AddHandler rptRewards.ItemDataBound, AddressOf rptRewards_ItemDataBound
                    ' The child view holds the recognitions whose RecogType and ItemClass both
                    ' match this class row.
                    rptRewards.DataSource = r.CreateChildView("ItemClasses")
                    rptRewards.DataBind()
                End If
            End If

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Fills one reward's labels, image and hidden fields and wires its redeem button to the client
    ''' confirmation script; a failing row is logged and hidden while binding carries on with the
    ''' next one.
    ''' </summary>
    Private Sub rptRewards_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs)
        Try
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

                Dim r As DataRowView = CType(e.Item.DataItem, DataRowView)

                'Fill the reward details
                Dim lblRewardName As Label = CType(e.Item.FindControl("lblName"), Label)
                Dim s As String = CType(GetStringFromRow(r, "Name"), String)
                lblRewardName.Text = s

                Dim lblRewardMsg As Label = CType(e.Item.FindControl("lblMessage"), Label)
                Dim rewardMessage As String = CType(GetStringFromRow(r, "Description"), String)
                lblRewardMsg.Text = rewardMessage

                Dim lblRewardPointsCostLabel As Label = CType(e.Item.FindControl("lblPointsCostLabel"), Label)
                lblRewardPointsCostLabel.Text = InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.PointsCost

                Dim lblRewardPointsCost As Label = CType(e.Item.FindControl("lblPointsCost"), Label)
                ' PointsCost is stored as text, so it is converted back to Decimal before being
                ' formatted as loyalty points.
                lblRewardPointsCost.Text = _formattingService.FormatLtyPoints(Convert.ToDecimal(e.Item.DataItem("PointsCost")), Nothing, False)

                Dim lblRewardExpiryLabel As Label = CType(e.Item.FindControl("lblExpiryLabel"), Label)
                lblRewardExpiryLabel.Text = InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.Expiry

                Dim lblRewardExpiryValue As Label = CType(e.Item.FindControl("lblExpiryValue"), Label)

                Dim expirydate As String = CType(GetStringFromRow(r, "ExpiryDateFormatted"), String)

                ' The value is copied only when it holds text; otherwise the label stays blank and
                ' the next check shows the "not applicable" text.
                If Not String.IsNullOrWhiteSpace(expirydate) Then
                    lblRewardExpiryValue.Text = e.Item.DataItem("ExpiryDateFormatted")
                End If

                If String.IsNullOrWhiteSpace(lblRewardExpiryValue.Text) Then
                    lblRewardExpiryValue.Text = InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.NotApplicable
                End If

                Dim lblQtyRemainingLabel As Label = CType(e.Item.FindControl("lblQtyRemainingLabel"), Label)
                lblQtyRemainingLabel.Text = InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.Remaining

                Dim lblQtyRemainingValue As Label = CType(e.Item.FindControl("lblQtyRemaining"), Label)

                ' UnlimitedReward was stored as the text of a Boolean, for example "True", which
                ' Convert.ToBoolean reads back.
                Dim isUnlimited As Boolean = Convert.ToBoolean(e.Item.DataItem("UnlimitedReward"))
                If (isUnlimited) Then
                    lblQtyRemainingValue.Text = InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.NotApplicable
                    lblQtyRemainingValue.Visible = True
                    lblQtyRemainingLabel.Visible = True
                Else
                    ' A remaining quantity that is missing or blank hides both the value and its
                    ' label; unlimited rewards always show the "not applicable" text instead.
                    If (e.Item.DataItem("QuantityRemainingFormatted") IsNot DBNull.Value) Then
                        lblQtyRemainingValue.Text = Convert.ToString(e.Item.DataItem("QuantityRemainingFormatted"))
                    End If
                    If (String.IsNullOrWhiteSpace(lblQtyRemainingValue.Text)) Then
                        lblQtyRemainingValue.Visible = False
                        lblQtyRemainingLabel.Visible = False
                    Else
                        lblQtyRemainingValue.Visible = True
                        lblQtyRemainingLabel.Visible = True
                    End If
                End If

                Dim rewardImage As Image = CType(e.Item.FindControl("imgReward"), Image)
                rewardImage.AlternateText = s

                ' The image URL is set only when a name exists; without one, the image keeps its
                ' markup URL and shows the reward name as its alternate text.
                Dim imagename As String = CType(GetStringFromRow(r, "ImageName"), String)

                If Not String.IsNullOrWhiteSpace(imagename) Then
                    rewardImage.ImageUrl = ContentDelivery.EntityImage(Vista.Cdn.Client.CdnMediaType.Manuals, imagename, 0, 0, True, -1)
                End If


                'ITEM GROUP **************************************************************

                Dim rewardHiddenItemGroup As HtmlInputHidden = CType(e.Item.FindControl("txtItemGroup"), HtmlInputHidden)
                'To get this item group to work correctly this needs to be the
                'Name of the Item Group
                rewardHiddenItemGroup.ID = "txtItemGroup" & mintCurrentConcRow
                rewardHiddenItemGroup.Value = CType(GetStringFromRow(r, "ItemGroup"), String)

                'ITEM CLASS
                Dim rewardHiddenItemClass As HtmlInputHidden = CType(e.Item.FindControl("txtItemClass"), HtmlInputHidden)
                rewardHiddenItemClass.Value = CType(GetStringFromRow(r, "ItemClass"), String)

                'ITEM CODE
                Dim rewardHiddenItemCode As HtmlInputHidden = CType(e.Item.FindControl("txtItemCode"), HtmlInputHidden)
                rewardHiddenItemCode.Value = CType(GetStringFromRow(r, "ItemNumber"), String)

                'ITEM NAME
                Dim rewardHiddenItemName As HtmlInputHidden = CType(e.Item.FindControl("txtItemName"), HtmlInputHidden)
                rewardHiddenItemName.Value = CType(GetStringFromRow(r, "Name"), String)

                'RECOG ID
                Dim rewardHiddenRecogId As HtmlInputHidden = CType(e.Item.FindControl("txtRecogId"), HtmlInputHidden)
                rewardHiddenRecogId.Value = CType(GetStringFromRow(r, "RecogId"), String)

                'POINTS REQUIRED
                Dim rewardHiddenPointsRequired As HtmlInputHidden = CType(e.Item.FindControl("txtPointsCost"), HtmlInputHidden)
                rewardHiddenPointsRequired.Value = CType(GetStringFromRow(r, "PointsCost"), String)

                'IS COLLECTED
                Dim rewardHiddenIsCollected As HtmlInputHidden = CType(e.Item.FindControl("txtIsCollected"), HtmlInputHidden)
                ' IsCollected and LimitToComplexId are assigned directly from the row rather than
                ' through GetStringFromRow.
                rewardHiddenIsCollected.Value = e.Item.DataItem("IsCollected")

                'LIMIT TO COMPLEX ID
                Dim rewardHiddenLimitToComplexId As HtmlInputHidden = CType(e.Item.FindControl("txtLimitToComplexId"), HtmlInputHidden)
                rewardHiddenLimitToComplexId.Value = e.Item.DataItem("LimitToComplexId")

                'PICKUP EXPIRY (COLLECTION PERIOD)
                Dim txtPickupExpiry As HtmlInputHidden = CType(e.Item.FindControl("txtPickupExpiry"), HtmlInputHidden)
                txtPickupExpiry.Value = CType(GetStringFromRow(r, "PickupExpiry"), String)

                'PICKUP NOTES (COLLECTION NOTES)
                Dim txtPickupNotes As HtmlInputHidden = CType(e.Item.FindControl("txtPickupNotes"), HtmlInputHidden)
                txtPickupNotes.Value = CType(GetStringFromRow(r, "PickupNotes"), String)

                'Fill in the redeem button
                Dim rewardRedeemBtn As LinkButton = CType(e.Item.FindControl("ibtnRedeem"), LinkButton)
                ' Renamed with the same counter as the hidden fields so that each redeem button
                ' has its own ID.
                rewardRedeemBtn.ID = "ibtnRedeem" & mintCurrentConcRow
                'Make the redeem button available if the member can afford the higher valued rewards
                rewardRedeemBtn.Visible = CDec(e.Item.DataItem("PointsCost")) <= ViewModel.CurrentBalance
                Dim RedeemImgUrl As String = ContentDelivery.TicketingSiteImage("Kiosk", language, "Redeem.gif")
                rewardRedeemBtn.Text = InternetTicketing.Infrastructure.Localisation.LoyaltyRewardShop.RedeemButton
                ' Passes twelve values to the client script in a fixed order (group, class, code,
                ' name, recognition ID, cost, collected flag, complex ID, pickup notes, pickup
                ' expiry, remaining-quantity label, language); any change on either side must keep
                ' that order.
                rewardRedeemBtn.Attributes.Add("onclick", "return OpenRedeemConfirmationWindow('" & rewardHiddenItemGroup.ClientID & "', '" & rewardHiddenItemClass.ClientID & "', '" & rewardHiddenItemCode.ClientID & "', '" & rewardHiddenItemName.ClientID & "', '" & rewardHiddenRecogId.ClientID & "', '" & rewardHiddenPointsRequired.ClientID & "', '" & rewardHiddenIsCollected.ClientID & "', '" & rewardHiddenLimitToComplexId.ClientID & "', '" & txtPickupNotes.ClientID & "', '" & txtPickupExpiry.ClientID & "', '" & lblQtyRemainingValue.ClientID & "', '" & mstrCurrentLang & "');")

            End If

        Catch ex As Exception
            _logger.LogMessage("Failed to bind reward item")
            _logger.LogException(ex)

            'Continue databinding
            e.Item.Visible = False 'make sure any invalid rows are not output to the screen
        Finally
            ' Runs from Finally, so the counter advances for every bound item of every type,
            ' including failed ones, and suffixes are never reused within a request.
            mintCurrentConcRow += 1

        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the row or column name is missing or the cell is DBNull, and otherwise
    ''' the stored value; callers cast the result to String, which turns Nothing into an empty
    ''' label.
    ''' </summary>
    Private Function GetStringFromRow(ByVal row As DataRowView, ByVal columnName As Object) As Object
        If row Is Nothing Or columnName Is Nothing Then Return Nothing

        If row.Row.IsNull(columnName) Then
            Return Nothing
        End If

        Return row.Item(columnName)
    End Function

    ''' <summary>
    ''' Loads this session's order into mobjOrder and returns True only when no error flag was
    ''' raised; it is called from Page_Init and again from LoadRewards when the order is missing.
    ''' </summary>
    Private Function GetOrder() As Boolean
        Dim strErr As String

        Try
            Dim userId As String = visUtilities.GetUserSessionID(Context)

            ' A blank or whitespace-only session ID is reported through the client error manager
            ' and ends the attempt; Exit Try still runs the Finally block that sets the return
            ' value.
            If Trim(userId) = "" Then

                'Should not be able to be here if this is the case so if it is log as a medium level security issue
                'as it could indicate someone trying to hack into the loyalty system.
                Call DataServices.ClientErrorMgr(-1, "Customer ID cannot be resolved, therefore could not make an order for this customer as could not uniquely identify them. This should not happen, potentially someone trying to hack the site, so catch here.", className & " - GetOrder", visUtilities.GetDBAppId)

                'Return a message
                mblnUnexpectedErr = True
                Exit Try

            End If


            'Attempt to get the order
            mobjOrder = visUtilities.GetOrder(userId, strErr)

            ' Both a missing order and any status text other than "OK" count as failure, so an
            ' order returned with a warning status is treated the same as no order.
            If mobjOrder Is Nothing Or strErr <> "OK" Then
                Call DataServices.ClientErrorMgr(-1, "There was a problem getting your local order.", className & " - GetOrder", visUtilities.GetDBAppId)
                mblnUnexpectedErr = True
                Exit Try
            End If

        Catch ex As Exception

            mblnUnexpectedErr = True
            Call DataServices.ClientErrorMgr(-1, "Error retrieving order data" & ex.Message.ToString, className & " - GetOrder", visUtilities.GetDBAppId)
        Finally
            ' The result comes from the page-level flag, not from mobjOrder, so a flag raised
            ' earlier in the same request makes every later call return False.
            If mblnUnexpectedErr Then
                GetOrder = False
            Else
                GetOrder = True
            End If
        End Try

    End Function

End Class
