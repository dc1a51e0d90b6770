' Runs the gift store page: it loads the customer's in-progress gift store order, shows the
' general-sales concession catalogue grouped into tabs with the quantities already ordered, and on
' postback rebuilds the order's gift store concessions from the posted quantities and gift
' recipients. Page_PreInit stops the request when there is no gift store. Page_Load then loads the
' order and catalogue and, on postback, calls OrderConcessions, which replaces the concessions,
' validates and submits the order. GetConcessionsFromPost and OrderConcessions both set
' _hasValidationErrors, and _concessionsOrdered tells the checkout click handler whether to
' redirect.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.Serialization
Imports InternetTicketing.Controls.WebForms
Imports InternetTicketing.Domain.Services
Imports InternetTicketing.Infrastructure
Imports InternetTicketing.Infrastructure.Routing
Imports Ninject
Imports Vista.Connect
Imports Vista.Connect.Services
Imports Vista.Web

Partial Public Class visShop
    Inherits OrderPage

    ''' <summary>
    ''' Display data filled during Load: catalogue tabs, the validation message, and whether the
    ''' order holds any gift store concessions.
    ''' </summary>
    Protected Class Data
        Public ReadOnly Tabs As New List(Of Tab)
        ''' <summary>
        ''' Holds a single message, so a later failure overwrites an earlier one; an
        ''' unavailable-item message is replaced if validation then reports a maximum exceeded.
        ''' </summary>
        Public ValidationErrors As String
        Public ConcessionsOrdered As Boolean
    End Class

    ''' <summary>
    ''' Equality and hash use only Id, so two tabs with the same Id but different names compare
    ''' equal.
    ''' </summary>
    Protected Class Tab
        Public ReadOnly Id As Integer
        Public ReadOnly Name As String
        Public ReadOnly Items As New List(Of Item)

        Public Sub New(id As Integer, name As String)
            Me.Id = id
            Me.Name = name
        End Sub

        Public ReadOnly Property Key As String
            Get
                ' For example, Id 3 gives "tab-3".
                Return "tab-" & Me.Id
            End Get
        End Property

        Public Overrides Function Equals(other As Object) As Boolean
            Dim otherTab As Tab = TryCast(other, Tab)

            If otherTab Is Nothing OrElse Me.Id <> otherTab.Id Then
                Return False
            End If

            Return True
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Me.Id.GetHashCode()
        End Function
    End Class

    Protected Class Item
        ''' <summary>
        ''' Posted quantity fields are named with this prefix followed by the item Id, which the
        ''' POST parsing reads.
        ''' </summary>
        Public Const KeyPrefix As String = "item-"
        Public ReadOnly Id As String

        Public ReadOnly Property Key As String
            Get
                ' For example, Id "ABC" gives "item-ABC".
                Return KeyPrefix & Me.Id
            End Get
        End Property

        Public Sub New(id As String)
            Me.Id = id
        End Sub

        Public PriceInCents As Integer
        Public PriceForDisplay As String
        ''' <summary>
        ''' Filled from the order's non-gift lines only, or 0 when the item is not ordered.
        ''' </summary>
        Public Quantity As Integer
        Public MaxQuantity As Integer
        Public Description As String
        Public ExtendedDescription As String
        Public ImageUri As String
        Public IsGiftable As Boolean
        Public IsPickUpOnly As Boolean
    End Class

    Protected ReadOnly PageData As New Data()
    ''' <summary>
    ''' Field initializers resolve these services from the Ninject kernel each time a page instance
    ''' is constructed.
    ''' </summary>
    Private ReadOnly _giftStoreService As IGiftStoreService = DependencyModule.Kernel.Get(Of IGiftStoreService)()
    Private ReadOnly _cinemaService As ICinemaService = DependencyModule.Kernel.Get(Of ICinemaService)()
    Private ReadOnly _clientConfigurationService As IInternetTicketingConfigurationService = DependencyModule.Kernel.Get(Of IInternetTicketingConfigurationService)()
    Private ReadOnly _formattingService As IFormattingService = DependencyModule.Kernel.Get(Of IFormattingService)()
    Private ReadOnly _orderConcessionService As IOrderConcessionService = DependencyModule.Kernel.Get(Of IOrderConcessionService)()
    Private ReadOnly _orderService As OrderService = DependencyModule.Kernel.Get(Of OrderService)()
    Private ReadOnly _orderValidationService As OrderValidationService = DependencyModule.Kernel.Get(Of OrderValidationService)()
    Private ReadOnly _userSesssionService As IUserSessionService = DependencyModule.Kernel.Get(Of IUserSessionService)()
    Private ReadOnly _logger As ILogger = DependencyModule.Kernel.Get(Of ILogger)()

    ''' <summary>
    ''' Set by GetConcessionsFromPost and OrderConcessions and never cleared within a request.
    ''' </summary>
    Private _hasValidationErrors As Boolean
    ''' <summary>
    ''' True only after every check passes and the order service accepts the concessions; read later
    ''' by the checkout click handler.
    ''' </summary>
    Private _concessionsOrdered As Boolean
    ''' <summary>
    ''' Stays Nothing when there is no in-progress gift store order, until OrderConcessions creates
    ''' one.
    ''' </summary>
    Private _order As Vista.Connect.Order
    Private _orderVersionTracker As IClientOrderVersionTracker
    Private _giftStore As Vista.Connect.Cinema
    ''' <summary>
    ''' Materialised once so LoadCatalogForDisplay and GetConcessionsFromPost read the same list.
    ''' </summary>
    Private _concessionItems As IEnumerable(Of Vista.Connect.ConcessionItem)

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' PreInit runs before Load, so without a gift store no order is loaded or changed.
    ''' </summary>
    Private Sub Page_PreInit(sender As Object, e As EventArgs) Handles Me.PreInit
        _giftStore = _cinemaService.GetGiftStore()

        If _giftStore Is Nothing Then
            Throw New Exception("Cannot access the gift store page when the gift store is not enabled.")
        End If
    End Sub

    Private Sub Page_LoadComplete(sender As Object, e As EventArgs) Handles Me.LoadComplete
        Dim headerControl As InternetTicketing.Controls.WebForms.HeaderControl

        ' The header lives on the master page and may be absent or lack a model, hence each null
        ' check.
        headerControl = TryCast(Page.Master.FindControl("HeaderControl"), InternetTicketing.Controls.WebForms.HeaderControl)
        If headerControl IsNot Nothing AndAlso headerControl.Model IsNot Nothing AndAlso headerControl.Model.NavigationMenu IsNot Nothing Then
            headerControl.Model.NavigationMenu.SelectedNavItem = InternetTicketing.Infrastructure.NavigationMenuOption.GiftStore
        End If
    End Sub

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        _order = LoadGiftStoreOrder()
        _orderVersionTracker = New WebFormsOrderVersionTracker(_order, txtDateOrderChanged, Me)
        _concessionItems = _giftStoreService.GetConcessionsForGeneralSales().ToList()

        ' OrderConcessions runs only on postback, and a successful one skips the cart and
        ' catalogue setup; a first visit or a failed postback falls through and shows the
        ' catalogue again.
        If Page.IsPostBack AndAlso OrderConcessions() AndAlso Not _hasValidationErrors Then
            Return
        End If

        ' Evaluated after OrderConcessions, so a failed postback reflects the concessions rebuilt
        ' from the posted values.
        PageData.ConcessionsOrdered = (_order IsNot Nothing AndAlso
            _order.GiftStoreConcessions.Any())

        SetupCartControl()
        LoadCatalogForDisplay()
    End Sub

    Private Sub SetupCartControl()
        Me.cartControl.Order = _order
        Me.cartControl.RenderMode = CartControl.Mode.GiftStore
    End Sub

    ''' <summary>
    ''' Fills PageData.Tabs from the catalogue, in its order, with the quantities the order already
    ''' holds for the customer.
    ''' </summary>
    Private Sub LoadCatalogForDisplay()
        ' Every item gets the same configured maximum.
        Dim maxQuantity = _clientConfigurationService.MaxConcessionItemQuantity
        Dim ordered = GetOrderConcessions()

        For Each concession In _concessionItems
            ' Tabs are created on first appearance, so catalogue items in tabs 2, 1, 2 produce
            ' tabs [2, 1], with tab 2 holding two items.
            Dim tab = PageData.Tabs.FirstOrDefault(Function(t) t.Id = concession.TabId)
            If tab Is Nothing Then
                tab = New Tab(concession.TabId, If(concession.TabName Is Nothing, "", concession.TabName.GetTranslation(IsPrimaryLanguage)))
                PageData.Tabs.Add(tab)
            End If

            Dim quantity As Integer
            ' When the item is not in the order, the quantity stays 0.
            ordered.TryGetValue(concession.Id, quantity)
            tab.Items.Add(New Item(concession.Id) With {
                .PriceInCents = concession.PriceInCents,
                .PriceForDisplay = _formattingService.FormatCurrency(concession.PriceInCents, True, Nothing, True),
                .Quantity = quantity,
                .MaxQuantity = maxQuantity,
                .Description = concession.GetDisplayDescription().GetTranslation(IsPrimaryLanguage),
                .ExtendedDescription = concession.GetDisplayExtendedDescription().GetTranslation(IsPrimaryLanguage),
                .ImageUri = concession.ImageUri,
                .IsGiftable = concession.IsElectronicallyDelivered
            })
        Next
    End Sub

    ''' <summary>
    ''' Returns True only when there are no validation errors and the order service reports success.
    ''' </summary>
    Private Function OrderConcessions() As Boolean
        If _order Is Nothing Then
            _order = New Vista.Connect.Order(_userSesssionService.GetUserSessionId(), _giftStore.ID)
        End If

        ' Cleared first so the posted quantities replace the previous ones rather than adding to
        ' them.
        _order.GiftStoreConcessions.Clear()

        ' Get the concession items from POST data and add concession
        ' items to the booking
        Dim concessionItemsFromPost As IEnumerable(Of Vista.Connect.Concession) = GetConcessionsFromPost(FormUtility.ParsePostValue(Request.Form, Item.KeyPrefix))
        Dim orderDelivery As OrderDelivery = New OrderDelivery()

        _orderConcessionService.AddGiftStoreConcessions(_order, orderDelivery, concessionItemsFromPost, False)

        ' Get recipients, add concession items for each recipient.
        Dim recipients As String = Request.Form("gift-recipients")

        ' The field holds a JSON array in the shape of Recipient; each recipient gets its own
        ' delivery carrying the recipient's name and email, the sender's name and the message.
        If Not String.IsNullOrEmpty(recipients) Then
            For Each recipient In recipients.FromJson(Of Recipient())()
                orderDelivery = New OrderDelivery()
                orderDelivery.DeliveryAddress.Name = recipient.Name
                orderDelivery.DeliveryAddress.Email = recipient.Email
                orderDelivery.BillingAddress.Name = recipient.SenderName

                orderDelivery.GiftMessage = recipient.GiftMessage

                Dim concessions As List(Of Vista.Connect.Concession) = GetConcessionsFromPost(recipient.Gifts).ToList()

                ' A recipient whose gifts yield no positive quantity adds nothing to the order.
                If concessions.Any(Function(c) c.Quantity > 0) Then
                    _orderConcessionService.AddGiftStoreConcessions(_order, orderDelivery, concessions, True)
                End If
            Next
        End If

        ' Validate.
        Dim validationResult As ValidationResult(Of OrderErrors) = _orderValidationService.Validate(_order, _orderVersionTracker)
        ' An invalid result whose cause is neither of the two handled below still blocks
        ' submission, but it leaves PageData.ValidationErrors as it was.
        If Not validationResult.IsValid Then
            Dim validationError As OrderErrors = validationResult.ValidationError
            _hasValidationErrors = True

            ' Every invalid result sets the flag. Only these two failures produce a message.
            If validationError.MaxItemQuantityExceeded Then
                PageData.ValidationErrors = String.Format(Localisation.Shop.ErrorMaxItem, validationError.MaxItemQuantity)
                _hasValidationErrors = True
            ElseIf validationError.MaxItemValueExceeded Then
                PageData.ValidationErrors = String.Format(Localisation.Shop.ErrorMaxValue,
                                                          _formattingService.FormatCurrency(validationError.MaxItemValueInCents, True, Nothing, True))
                _hasValidationErrors = True
            End If
        End If

        ' AndAlso skips the order service whenever any error is flagged, including unknown item
        ' ids found before validation.
        _concessionsOrdered = Not _hasValidationErrors AndAlso _orderService.OrderGiftStoreConcessions(_order)
        Return _concessionsOrdered
    End Function

    ''' <summary>
    ''' A non-gift-store order is ignored. On postback it is also cancelled for the session, because
    ''' OrderConcessions will then start a new order; on a plain GET it is left intact.
    ''' </summary>
    Private Function LoadGiftStoreOrder() As Vista.Connect.Order
        ' Load any in-progress order. Fully loads the order.
        Dim order = LoadInProgressOrder()
        Dim sessionId = _userSesssionService.GetUserSessionId()

        ' If the in-progress order is not a gift store order, then ignore it and set to null.
        If order IsNot Nothing AndAlso Not order.IsOnlineShopOrder Then
            order = Nothing

            If IsPostBack Then
                _orderService.CancelOrder(sessionId)
            End If
        End If

        Return order
    End Function

    Private Function GetConcessionsFromPost(postValues As IDictionary(Of String, Integer)) As IEnumerable(Of Vista.Connect.Concession)
        ' ToDictionary throws if the catalogue holds two items with the same Id.
        Dim itemLookup = _concessionItems.ToDictionary(Function(c) c.Id)
        Dim invalidItemIds As New List(Of String)
        Dim concessionItems As New List(Of Vista.Connect.Concession)

        ' Non-positive quantities are dropped silently. For example, {"A":2, "B":0, "Z":1} against
        ' a catalogue of A and B yields one concession, A×2, and flags Z as invalid.
        For Each postValue In postValues.Where(Function(p) p.Value > 0)
            Dim itemFromLookup As Vista.Connect.ConcessionItem = Nothing
            If itemLookup.TryGetValue(postValue.Key, itemFromLookup) Then
                concessionItems.Add(_orderConcessionService.Map(itemFromLookup, postValue.Value))
            Else
                invalidItemIds.Add(postValue.Key)
            End If
        Next

        ' Set validation error for unavailable item ids.
        If invalidItemIds.Any() Then
            PageData.ValidationErrors = Localisation.Shop.ErrorItemNoLongerAvailable
            ' Logged under the name Page_Load, the event through which this is reached.
            LogError("Page_Load", "Invalid items in POST: " & String.Join(", ", invalidItemIds))
            _hasValidationErrors = True
        End If

        Return concessionItems
    End Function

    ''' <summary>
    ''' Sums the non-gift lines by ItemCode, so lines of code X with quantities 1 and 2 give X=3.
    ''' The keys must match the concession Ids looked up in LoadCatalogForDisplay.
    ''' </summary>
    Private Function GetOrderConcessions() As IDictionary(Of String, Integer)
        If _order Is Nothing Then
            Return New Dictionary(Of String, Integer)()
        End If

        Return _order.GiftStoreConcessions _
            .Where(Function(c) c.IsGift = False) _
            .GroupBy(Function(c) c.ItemCode) _
            .ToDictionary(Function(g) g.Key,
                          Function(g) g.Sum(Function(c) c.Quantity))
    End Function

    Private Sub btnShopCheckout_Click(sender As Object, e As EventArgs) Handles btnShopCheckout.ServerClick
        ' Click handlers run after Load, so the flag reflects this postback; otherwise the page
        ' re-renders showing any errors.
        If _concessionsOrdered Then
            Response.Redirect(TicketingUrls.GetConfirmUrl(IsPrimaryLanguage))
        End If
    End Sub

    Private Sub LogError(methodName As String, errorMessage As String)
        _logger.LogMessage(String.Format("visShop ({0}): {1}", methodName, errorMessage))
    End Sub

    Protected Overrides Function GetPagePath() As String
        Return "visShop.aspx"
    End Function

#Region "Data Contracts"

    ''' <summary>
    ''' Maps the lower-case JSON names; Gifts maps item Ids to quantities, in the same form as the
    ''' posted quantity fields.
    ''' </summary>
    <DataContract>
    Private Class Recipient
        <DataMember(Name:="name")>
        Public Property Name As String
        <DataMember(Name:="email")>
        Public Property Email As String
        <DataMember(Name:="senderName")>
        Public Property SenderName As String
        <DataMember(Name:="message")>
        Public Property GiftMessage As String
        <DataMember(Name:="gifts")>
        Public Property Gifts As Dictionary(Of String, Integer)
    End Class

#End Region
End Class
