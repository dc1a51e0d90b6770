' Stand-in for the maker's Vista.Connect library (not available here): the ticketing entities this site uses.
Imports Vista.Loyalty.Interpreter

Namespace Connect

    Public Class Cinema
        Public Property ID As String
        Public Property Name As Translation
        Public Property HasConcessions As Boolean
        Public Property DisplaySofaSeats As Boolean
        ''' <summary>A gift store sells items and gifts only, with no sessions.</summary>
        Public Property IsGiftStore As Boolean
        ''' <summary>The cinema's sales server is open for online sales.</summary>
        Public Property IsOnlineSalesAvailable As Boolean

        Public Function GetDisplayName() As Translation
            Return Name
        End Function
    End Class

    Public Class ScheduledFilm
        Public Property ScheduledFilmId As String
        Public Property FilmHOPK As String
        Public Property FilmHOCode As String
        Public Property Title As Translation
        Public Property Rating As Translation
        Public ReadOnly Property Sessions As ICollection(Of Session) = New List(Of Session)

        Public Function GetDisplayTitle() As Translation
            Return Title
        End Function
    End Class

    Public Class Session
        Public Property SessionId As String
        Public Property CinemaId As String
        Public Property ScheduledFilmId As String
        Public Property FilmTitle As Translation
        Public Property Showtime As DateTime
        Public Property ScreenNumber As Integer
        Public Property ScreenName As Translation
        Public Property IsAllocatedSeating As Boolean
        Public Property PriceGroupCode As String

        Public Function GetDisplayScreenName() As Translation
            Return ScreenName
        End Function
    End Class

    Public Enum TicketCategories
        Standard
        Loyalty
        ThirdParty
        Voucher
    End Enum

    ''' <summary>
    ''' Orders ticket category tabs: standard tickets first, then loyalty, third-party and vouchers.
    ''' </summary>
    Public Class TicketCategoriesComparer
        Implements IComparer(Of TicketCategories)

        Public Function Compare(x As TicketCategories, y As TicketCategories) As Integer Implements IComparer(Of TicketCategories).Compare
            Return CInt(x).CompareTo(CInt(y))
        End Function
    End Class

    Public Enum ThirdPartyMemberTicketTypes
        Undefined
        Loyalty
        TwoStepAuthorised
    End Enum

    ''' <summary>
    ''' A kind of seating area of a cinema (stalls, lounge...).
    ''' </summary>
    Public Class AreaCategory
        Public Property ID As String
        Public Property Description As Translation

        Public Function GetDescription() As Translation
            Return Description
        End Function
    End Class

    ''' <summary>
    ''' A ticket type on sale for a session, with its price (which includes its ticket fee).
    ''' </summary>
    Public Class SessionTicketType
        Public Property TicketTypeCode As String
        Public Property Description As String
        Public Property DescriptionAlt As String
        Public Property PriceInCents As Integer
        Public Property TicketFeeInCents As Integer
        Public Property BookingFeeInCents As Integer
        Public Property TicketCategory As TicketCategories
        Public Property AreaCategoryCode As String
        Public Property AreaCategorySequence As Integer
        Public Property SeatCount As Integer = 1
        Public Property IsPackageTicket As Boolean
        Public Property DisplaySequence As Integer
        Public Property IsAllocatableSeating As Boolean
        Public Property IsDynamicallyPriced As Boolean
        Public Property LoyaltyRecognitionId As String = ""
        Public Property LoyaltyRecognitionSequenceNumber As Integer
        Public Property LoyaltyBalanceTypeId As Integer?
        Public Property LoyaltyPointsCost As Decimal?
        Public Property ThirdPartyMembershipName As String = ""
        Public Property ThirdPartyMemberTicketType As ThirdPartyMemberTicketTypes
        Public Property ChildTickets As New List(Of SessionTicketType)

        Public ReadOnly Property IsThirdPartyMemberTicket As Boolean
            Get
                Return TicketCategory = TicketCategories.ThirdParty
            End Get
        End Property

        ''' <summary>
        ''' The ticket fee; every sales channel pays the same one here.
        ''' </summary>
        Public Function GetTotalTicketFeeAmountInCents(salesChannel As String) As Integer
            Return TicketFeeInCents
        End Function
    End Class

    ''' <summary>
    ''' One ticket in an order (a package counts as one ticket with several seats).
    ''' </summary>
    Public Class Ticket
        Public Property Id As Integer
        Public Property SessionId As Integer
        Public Property TicketTypeCode As String
        Public Property Description As String
        Public Property DescriptionAlt As String
        Public Property TicketCategory As TicketCategories
        Public Property PriceEachInCents As Integer
        Public Property TotalTicketFeeAmountInCents As Integer?
        Public Property BookingFeeInCents As Integer
        Public Property SeatCount As Integer
        Public Property IsAllocatedSeat As Boolean
        ''' <summary>The seats held for the ticket, as "row-seat".</summary>
        Public Property Seats As New List(Of String)
        Public Property LoyaltyRecognitionId As String = ""
        Public Property VoucherBarcode As String
        Public Property VoucherPIN As String
        Public Property ThirdPartyMembershipName As String = ""
        Public Property ThirdPartyMemberCardNumber As String
        Public Property ThirdPartyMemberCardHash As String

        Public ReadOnly Property IsVoucher As Boolean
            Get
                Return Not String.IsNullOrEmpty(VoucherBarcode)
            End Get
        End Property

        Public ReadOnly Property IsThirdPartyMemberTicket As Boolean
            Get
                Return TicketCategory = TicketCategories.ThirdParty
            End Get
        End Property

        Public Function GetDisplayDescription() As Translation
            Return New Translation With {.Primary = Description, .Alternate = DescriptionAlt}
        End Function
    End Class

    ''' <summary>
    ''' Tickets of one type, price, voucher and member card in an order, counted together.
    ''' </summary>
    Public Class GroupedTicket
        Public Property TicketTypeCode As String
        Public Property Description As String
        Public Property DescriptionAlt As String
        Public Property Quantity As Integer
        Public Property TotalPriceInCents As Long
        Public Property TotalTicketFeeAmountInCentsPerTicket As Integer?
        Public Property IsAllocatedSeat As Boolean
        Public Property VoucherBarcode As String
        Public Property VoucherPIN As String
        Public Property ThirdPartyMembershipName As String = ""
        Public Property ThirdPartyMemberCardNumber As String
        Public Property ThirdPartyMemberCardHash As String

        Public Function GetDisplayDescription() As Translation
            Return New Translation With {.Primary = Description, .Alternate = DescriptionAlt}
        End Function
    End Class

    ''' <summary>
    ''' A session of an order with the order's tickets for it.
    ''' </summary>
    Public Class SessionOrder
        Public Property Id As Integer
        Public Property Session As Session
        Public Property Tickets As New List(Of Ticket)
        ''' <summary>The visitor has chosen the session's seats (they may be reserved, not yet booked).</summary>
        Public Property SeatSelectionDone As Boolean
        Public Property Concessions As IList(Of Concession) = New List(Of Concession)

        Public ReadOnly Property ScheduledFilmId As String
            Get
                Return Session.ScheduledFilmId
            End Get
        End Property

        Public ReadOnly Property FilmName As String
            Get
                Return Session.FilmTitle.Primary
            End Get
        End Property

        ''' <summary>The cinema itself runs its sessions.</summary>
        Public ReadOnly Property CinemaOperatorCode As String
            Get
                Return Session.CinemaId
            End Get
        End Property

        Public Function GetDisplayScreenName() As Translation
            Return Session.ScreenName
        End Function

        ''' <summary>The session's tickets and concessions.</summary>
        Public ReadOnly Property SubtotalInCents As Long
            Get
                Return Tickets.Sum(Function(t) CLng(t.PriceEachInCents)) + Concessions.Sum(Function(c) CLng(c.Quantity) * c.PriceInCents)
            End Get
        End Property

        ''' <summary>Seats can be chosen when the session allocates seats and a ticket takes them.</summary>
        Public ReadOnly Property IsSeatSelectionAvailable As Boolean
            Get
                Return Session.IsAllocatedSeating AndAlso Tickets.Any(Function(t) t.IsAllocatedSeat)
            End Get
        End Property

        Public ReadOnly Property HasOrderedAnySeats As Boolean
            Get
                Return Tickets.Any(Function(t) t.Seats.Any())
            End Get
        End Property

        Public ReadOnly Property HasSelectedAllSeats As Boolean
            Get
                Dim allocated = Tickets.Where(Function(t) t.IsAllocatedSeat).ToList()
                Return SeatSelectionDone OrElse (allocated.Any() AndAlso allocated.All(Function(t) t.Seats.Count = t.SeatCount))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The visitor's order as the order database holds it, with totals in cents.
    ''' </summary>
    Public Class Order
        Public Property UserSessionId As String
        Public Property CinemaId As String
        Public Property CurrentSessionId As Integer?
        Public Property LastUpdatedTime As Date?
        Public Property PaymentStarted As Boolean
        Public Property IsOnlineShopOrder As Boolean
        Public Property LoyaltyMember As LoyaltyMember
        ''' <summary>Ticket prices, fees and booking fees of the whole order.</summary>
        Public Property TotalPrice As Integer
        Public Property BookingFeeInCents As Integer
        Public Property FreightValueInCents As Long
        Public Property DeliveryMethodCode As String
        Public Property Sessions As New List(Of SessionOrder)
        ''' <summary>The recipients of the order's items, once loaded.</summary>
        Public Property Deliveries As New List(Of OrderDelivery)
        ''' <summary>Items bought from the cinema's gift store, once loaded.</summary>
        Public Property GiftStoreConcessions As New List(Of GiftStoreConcession)
        ''' <summary>What has been paid towards the order, once loaded.</summary>
        Public Property Payments As New List(Of OrderPayment)
        ''' <summary>The cinema's number for the completed booking.</summary>
        Public Property BookingNumber As Integer?
        Public Property CustomerName As String
        Public Property CustomerEmail As String
        ''' <summary>The order buys a loyalty membership that must be activated before use.</summary>
        Public Property IsLoyaltyActivationPurchase As Boolean

        Public Sub New()
        End Sub

        ''' <summary>A new order of the user session at the cinema (or gift store).</summary>
        Public Sub New(userSessionId As String, cinemaId As String)
            Me.UserSessionId = userSessionId
            Me.CinemaId = cinemaId
        End Sub

        Public ReadOnly Property IsFullyPaid As Boolean
            Get
                Return Payments.Any() AndAlso Payments.Sum(Function(p) CLng(p.AmountInCents)) >= TotalPrice
            End Get
        End Property

        Public ReadOnly Property IsDeliveryMethodSet As Boolean
            Get
                Return Not String.IsNullOrEmpty(DeliveryMethodCode)
            End Get
        End Property

        ''' <summary>The delivery of an online shop order's items: its first delivery.</summary>
        Public ReadOnly Property OrderDelivery As OrderDelivery
            Get
                Return Deliveries.FirstOrDefault()
            End Get
        End Property

        Public ReadOnly Property CurrentSession As SessionOrder
            Get
                Return Sessions.FirstOrDefault(Function(s) CurrentSessionId.HasValue AndAlso s.Id = CurrentSessionId.Value)
            End Get
        End Property

        Public ReadOnly Property HasLoggedInAsLoyaltyMember As Boolean
            Get
                Return LoyaltyMember IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property AllTickets As IEnumerable(Of Ticket)
            Get
                Return Sessions.SelectMany(Function(s) s.Tickets)
            End Get
        End Property

        ''' <summary>The concessions of all the order's sessions, once loaded.</summary>
        Public ReadOnly Property AllConcessions As IEnumerable(Of Concession)
            Get
                Return Sessions.SelectMany(Function(s) s.Concessions)
            End Get
        End Property

        Public ReadOnly Property VoucherTickets As IEnumerable(Of Ticket)
            Get
                Return AllTickets.Where(Function(t) t.IsVoucher)
            End Get
        End Property

        Public ReadOnly Property ThirdPartyMemberTickets As IEnumerable(Of Ticket)
            Get
                Return AllTickets.Where(Function(t) t.IsThirdPartyMemberTicket)
            End Get
        End Property

        Public ReadOnly Property HasAnyThirdPartyMemberTickets As Boolean
            Get
                Return ThirdPartyMemberTickets.Any()
            End Get
        End Property

        Public Function GetTicketsForSession(session As Session) As IEnumerable(Of Ticket)
            Return AllTickets.Where(Function(t) CStr(t.SessionId) = session.SessionId)
        End Function
    End Class

    ''' <summary>
    ''' Where and to whom some of an order's items go; Code names it within the order.
    ''' </summary>
    Public Class OrderDelivery
        Public Property Code As String
        Public Property DeliveryAddress As New OrderDeliveryAddress
        Public Property BillingAddress As New OrderDeliveryAddress
        Public Property GiftMessage As String
        Public Property IsGiftWrapped As Boolean
    End Class

    Public Class OrderDeliveryAddress
        Public Property Name As String
        Public Property CompanyName As String
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property Address3 As String
        Public Property Town As String
        Public Property Country As String
        Public Property Postcode As String
        Public Property PhoneNumber As String
        Public Property Email As String

        Public Sub CopyFrom(address As OrderDeliveryAddress)
            Name = address.Name
            CompanyName = address.CompanyName
            Address1 = address.Address1
            Address2 = address.Address2
            Address3 = address.Address3
            Town = address.Town
            Country = address.Country
            Postcode = address.Postcode
            PhoneNumber = address.PhoneNumber
            Email = address.Email
        End Sub
    End Class

    ''' <summary>A payment made towards an order.</summary>
    Public Class OrderPayment
        Public Property AmountInCents As Integer
        Public Property CardType As String
        Public Property MaskedCardNumber As String
    End Class

    ''' <summary>What the visitor entered on the card payment page.</summary>
    Public Class PaymentFields
        Public Property CardType As String
        Public Property CardName As String
        Public Property CardNumber As String
        Public Property CardCVC As String
        Public Property ZipCode As String
        Public Property BankAccountNumber As String
        Public Property BankSortCode As String
        Public Property BankName As String
        Public Property CardIssueNumber As String
        Public Property GatewayAuthId As String
        Public Property CardExpiryDate As Date?
        Public Property CardValidFromDate As Date?
        Public Property NumberOfInstalments As Integer?
        Public Property SaveCardToWallet As Boolean
    End Class

    Public Class HttpHeaderPaymentInfo
        Public Property Accept As String
        Public Property UserAgent As String
    End Class

    ''' <summary>How an order may be paid.</summary>
    Public Class PaymentMethods
        Public Property PaymentIsRequired As Boolean
        Public Property IsPayOnPickupAllowed As Boolean
        Public Property LoyaltyBalanceAsPayTypeAllowed As Boolean
        Public Property GiftCardPaymentsAreAllowed As Boolean
        Public Property IsLoyaltyGiftCard As Boolean
        Public Property ExternallyHostedPaymentMethods As IEnumerable(Of String) = New List(Of String)
        Public Property CardWallets As IEnumerable(Of WalletCard) = New List(Of WalletCard)
        ''' <summary>The card payment page is always one of the methods.</summary>
        Public ReadOnly Property NumberOfPaymentMethods As Integer
            Get
                Return 1 + If(IsPayOnPickupAllowed, 1, 0) + If(LoyaltyBalanceAsPayTypeAllowed, 1, 0) + If(GiftCardPaymentsAreAllowed, 1, 0) +
                    If(CardWallets.Any(), 1, 0) + ExternallyHostedPaymentMethods.Count()
            End Get
        End Property

        Public ReadOnly Property HasSinglePaymentMethod As Boolean
            Get
                Return NumberOfPaymentMethods = 1
            End Get
        End Property
    End Class

    ''' <summary>The customer's details and payment choice on the confirm page.</summary>
    Public Class ConfirmOrderFields
        Public Property Name As String
        Public Property Email As String
        Public Property Phone As String
        Public Property MobileMake As String
        Public Property MobileModel As String
        Public Property PickupComments As String
        Public Property LoyaltyCardNumber As String
        Public Property CardNumber As String
        Public Property WebRedirectPaymentMethod As String
        Public Property SendSMSConfirmation As Boolean
        Public Property IsLoyaltyMember As Boolean
        Public Property AgreeToTerms As Boolean
        Public Property IsPayOnPickup As Boolean
        Public Property IsLoyaltyCardPayment As Boolean
        Public Property IsGiftCardPayment As Boolean
        Public Property IsCardWalletPayment As Boolean
        Public Property IsVistaHostedPayment As Boolean
        Public Property CardWalletToPayWith As WalletCard
    End Class

    ''' <summary>A card saved in a loyalty member's wallet, known by its token.</summary>
    Public Class WalletCard
        Public Property AccessToken As String
        Public Property MaskedCardNumber As String
        Public Property CardType As String
    End Class

    Public Enum OrderPurchaseType
        Standard
        LoyaltyPointsCompleteOrder
        LoyaltyPointsTransactionOnly
        Registration
        BasketLoyalty
    End Enum

    ''' <summary>An item bought from a gift store; an electronically delivered one needs no post.</summary>
    ''' <summary>An item bought from the gift store, with the delivery it goes with.</summary>
    Public Class GiftStoreConcession
        Inherits Concession

        Public Property IsElectronicallyDelivered As Boolean
        Public Property IsGift As Boolean
        Public Property DeliveryCode As String

        Public ReadOnly Property ItemCode As String
            Get
                Return ItemId
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Keeps the time of the order version a visitor's page was built from.
    ''' </summary>
    Public Interface IClientOrderVersionTracker
        Function GetClientOrderLastUpdatedTime() As Date?
        Sub SetClientOrderLastUpdatedTime(value As Date?)
    End Interface

    Public Class SeatData
        Public Property AreaCategoryCode As String
        Public Property AreaNumber As Integer
        Public Property RowIndex As Integer
        Public Property ColumnIndex As Integer
    End Class

    ''' <summary>
    ''' A concession item a cinema sells, with the promotion price a promotion code gives it.
    ''' </summary>
    Public Class ConcessionItem
        Public Property Id As String
        Public Property Description As String
        Public Property DescriptionAlt As String
        Public Property ExtendedDescription As String
        Public Property ExtendedDescriptionAlt As String
        Public Property PriceInCents As Integer
        Public Property TabId As Integer
        Public Property TabName As Translation
        Public Property ImageUri As String
        Public Property RestrictToLoyalty As Boolean
        Public Property RecognitionId As Integer?
        Public Property PromotionPriceInCents As Integer?
        Public Property PromotionActivationCode As String
        ''' <summary>A gift-store item that is sent by e-mail rather than posted.</summary>
        Public Property IsElectronicallyDelivered As Boolean

        Public ReadOnly Property IsRecognition As Boolean
            Get
                Return RecognitionId.HasValue
            End Get
        End Property

        Public Function GetDisplayDescription() As Translation
            Return New Translation With {.Primary = Description, .Alternate = DescriptionAlt}
        End Function

        Public Function GetDisplayExtendedDescription() As Translation
            Return New Translation With {.Primary = ExtendedDescription, .Alternate = ExtendedDescriptionAlt}
        End Function
    End Class

    ''' <summary>
    ''' Concession items of one kind in an order, sold with a session.
    ''' </summary>
    Public Class Concession
        Public Property ItemId As String
        Public Property SessionId As Integer
        Public Property Quantity As Integer
        ''' <summary>The price of one, after any promotion.</summary>
        Public Property PriceInCents As Integer
        Public Property Description As String
        Public Property DescriptionAlt As String
        Public Property RecognitionId As Integer?
        Public Property PromotionCode As String

        Public Function GetDisplayDescription() As Translation
            Return New Translation With {.Primary = Description, .Alternate = DescriptionAlt}
        End Function
    End Class

    Public Class Promotion
        Public Property Code As String
        Public Property ItemId As String
        Public Property ReportCode As String
        Public Property Price As Integer
        Public Property Discount As Decimal
        Public Property PriceOff As Integer
        Public Property PromotionActivationCode As String
    End Class

    Public Class Seat
        Public Property RowId As String
        Public Property SeatNumber As String
    End Class

    ''' <summary>A way the cinema delivers items.</summary>
    Public Class DeliveryMethod
        Public Property Code As String
        Public Property Name As Translation
        ''' <summary>Items go by e-mail, not by post.</summary>
        Public Property IsElectronic As Boolean

        Public Function GetDisplayName() As Translation
            Return Name
        End Function
    End Class

    ''' <summary>A cinema operator (the company running a cinema): its code and long name.</summary>
    Public Class CinemaOperator
        Public Property OperatorCode As String
        Public Property LongName As String
    End Class

    ''' <summary>The loyalty points of one balance type before and after an order.</summary>
    Public Class LoyaltyPointsAccrual
        Public Property BalanceTypeName As String
        Public Property PointsBefore As Decimal
        Public Property PointsAfter As Decimal
        Public Property IsDefaultBalanceType As Boolean

        Public ReadOnly Property PointsEarned As Decimal
            Get
                Return PointsAfter - PointsBefore
            End Get
        End Property
    End Class

    Public Class BookingConfirmationService
        ''' <summary>
        ''' Reads "Name|before|after|Name2|before|after..." (the payment-finish step's balances); the
        ''' member's first balance type is the default one.
        ''' </summary>
        Public Shared Function ParseLoyaltyPointsAccrual(balances As String, balanceTypes As List(Of BalanceType)) As IEnumerable(Of LoyaltyPointsAccrual)
            Dim parts = balances.Split("|"c)
            Dim defaultName = balanceTypes.Select(Function(b) b.Name).FirstOrDefault()
            Return Enumerable.Range(0, parts.Length \ 3).Select(Function(i) New LoyaltyPointsAccrual With {.BalanceTypeName = parts(i * 3),
                .PointsBefore = Decimal.Parse(parts(i * 3 + 1), Globalization.CultureInfo.InvariantCulture), .PointsAfter = Decimal.Parse(parts(i * 3 + 2), Globalization.CultureInfo.InvariantCulture),
                .IsDefaultBalanceType = parts(i * 3) = defaultName}).ToList()
        End Function
    End Class


End Namespace
