' The stand-in server's data (see CinemaServer.vb): what it loads from stubs/data and the orders it keeps.
Imports System.Xml.Linq

Namespace Global.StandIn

    Public Class CinemaData
        Public Property Id As String
        Public Property Name As String
        Public Property NameAlt As String
        Public Property HasConcessions As Boolean
        Public Property SofaEnabled As Boolean
        Public Property PrintAtHome As Boolean
        ''' <summary>The "cinema" is the online gift store, whose items are sold on their own.</summary>
        Public Property IsGiftStore As Boolean
        ''' <summary>The country code SMS numbers start with, and how many leading digits of a local number to drop.</summary>
        Public Property PhoneCountryCode As String
        Public Property RemovePhoneLeadingDigits As Integer
        ''' <summary>Open, or ClosedBackendSystem when its sales server takes no online sales.</summary>
        Public Property Status As String
        Public ReadOnly Property Screens As New List(Of ScreenData)
    End Class

    Public Class ScreenData
        Public Property Number As Integer
        Public Property Name As String
        Public Property NameAlt As String
        ''' <summary>Seats of a free-seating screen, which has no seat plan.</summary>
        Public Property Capacity As Integer
        Public ReadOnly Property Areas As New List(Of AreaData)

        Public ReadOnly Property SeatCount As Integer
            Get
                Return If(Areas.Count = 0, Capacity, Areas.Sum(Function(a) a.Rows.Sum(Function(r) r.Seats.Count)))
            End Get
        End Property
    End Class

    Public Class AreaData
        Public Property Number As Integer
        Public Property CategoryCode As String
        Public Property Name As String
        Public Property NameAlt As String
        Public ReadOnly Property Rows As New List(Of RowData)
    End Class

    Public Class RowData
        Public Property Id As String
        ''' <summary>Index of the row in its area, from the top.</summary>
        Public Property Index As Integer
        Public ReadOnly Property Seats As New List(Of SeatPlace)
    End Class

    Public Class SeatPlace
        Public Property Number As String
        ''' <summary>Position of the seat in its row, gaps included.</summary>
        Public Property Column As Integer
        Public Property SofaPartner As String
        Public Property Unavailable As Boolean
    End Class

    Public Class FilmData
        Public Property Id As String
        Public Property HOPK As String
        Public Property Code As String
        Public Property Title As String
        Public Property TitleAlt As String
        Public Property Rating As String
        Public Property RatingAlt As String
    End Class

    Public Class TicketTypeData
        Public Property Code As String
        Public Property Description As String
        Public Property DescriptionAlt As String
        ''' <summary>Price including the ticket fee.</summary>
        Public Property PriceInCents As Integer
        Public Property FeeInCents As Integer
        Public Property BookingFeeInCents As Integer
        ''' <summary>Standard, Loyalty, Voucher or ThirdParty.</summary>
        Public Property Category As String
        Public Property AreaCategoryCode As String
        Public Property MembershipName As String
        ''' <summary>The points a loyalty member may pay the ticket with instead of its price, if any.</summary>
        Public Property PointsCost As Decimal?
        ''' <summary>Child ticket type codes and quantities of a package.</summary>
        Public ReadOnly Property Children As New List(Of KeyValuePair(Of String, Integer))
        ''' <summary>Concession item codes and quantities a package includes.</summary>
        Public ReadOnly Property ChildItems As New List(Of KeyValuePair(Of String, Integer))
        ''' <summary>Barcodes that can be entered for the ticket type.</summary>
        Public Property Barcodes As New List(Of String)

        Public ReadOnly Property SeatCount As Integer
            Get
                Return If(Children.Count = 0, 1, Children.Sum(Function(c) c.Value))
            End Get
        End Property
    End Class

    Public Class SessionData
        Public Property Id As Integer
        Public Property CinemaId As String
        Public Property FilmId As String
        Public Property ScreenNumber As Integer
        Public Property Showtime As Date
        Public Property PriceGroupCode As String
        Public Property IsAllocatedSeating As Boolean
        Public Property SoldOut As Boolean
    End Class

    Public Class ConcessionItemData
        Public Property Id As String
        Public Property CinemaId As String
        Public Property TabId As Integer
        Public Property TabName As String
        Public Property TabNameAlt As String
        Public Property Description As String
        Public Property DescriptionAlt As String
        Public Property ExtendedDescription As String
        Public Property ExtendedDescriptionAlt As String
        Public Property PriceInCents As Integer
        Public Property Image As String
        Public Property LoyaltyOnly As Boolean
        ''' <summary>A gift-store item that is sent by e-mail rather than posted.</summary>
        Public Property IsElectronic As Boolean
        ''' <summary>The points a loyalty member may pay one with instead of its price, if any.</summary>
        Public Property PointsCost As Decimal?
        ''' <summary>The loyalty recognition the item is the reward of, if any.</summary>
        Public Property RecognitionId As Integer?
        ''' <summary>Item codes and quantities a package holds.</summary>
        Public ReadOnly Property Children As New List(Of KeyValuePair(Of String, Integer))
    End Class

    ''' <summary>
    ''' A promotion code and what it does to the price of each of its items.
    ''' </summary>
    Public Class PromotionData
        Public Property Code As String
        Public Property CinemaId As String
        Public Property ReportCode As String
        Public ReadOnly Property Items As New List(Of PromotionItemData)
    End Class

    Public Class PromotionItemData
        Public Property ItemId As String
        Public Property PriceInCents As Integer?
        Public Property DiscountPercent As Decimal?
        Public Property PriceOffInCents As Integer?
    End Class

    Public Class VoucherData
        Public Property Barcode As String
        Public Property Pin As String
        Public Property TicketTypeCode As String
    End Class

    ''' <summary>
    ''' A third-party membership provider's rule: the cards it accepts (matching CardPattern and
    ''' not refused), how many of its tickets a card may buy per session, and at what price each.
    ''' </summary>
    Public Class MemberProviderData
        Public Property Name As String
        Public Property CardPattern As String
        Public Property RefusedCards As New List(Of String)
        Public Property MaxPerSession As Integer
        Public Property PriceInCents As Integer
        Public Property RefusedMessage As String
        ''' <summary>Told when a card has no tickets left; {0} is MaxPerSession.</summary>
        Public Property LimitMessage As String

        Public Function Accepts(cardNumber As String) As Boolean
            Return Text.RegularExpressions.Regex.IsMatch(If(cardNumber, ""), CardPattern) AndAlso Not RefusedCards.Contains(cardNumber)
        End Function
    End Class

    ''' <summary>
    ''' An order as the order database keeps it, under the visitor's user session id.
    ''' </summary>
    Public Class OrderRecord
        Public Property UserSessionId As String
        Public Property CinemaId As String = ""
        Public Property ClientId As String
        Public Property WorkstationName As String
        Public Property ClientClass As String
        Public Property LastUpdated As Date
        Public Property PaymentStarted As Boolean
        Public Property IsCompleted As Boolean
        Public Property CurrentSessionId As String = ""
        Public Property LastPromotionCode As String = ""
        ''' <summary>The order's temporary sales-server transaction, which holds reserved seats.</summary>
        Public Property TempTransactionId As String
        Public Property Sessions As New List(Of OrderSessionRecord)
        Public Property DeliveryMethodCode As String
        ''' <summary>The delivery fee, settled before payment.</summary>
        Public Property FreightInCents As Integer
        Public Property Deliveries As New List(Of DeliveryRecord)
        ''' <summary>Gift-store items, sold without a session.</summary>
        Public Property GiftStoreConcessions As New List(Of ConcessionRecord)
        Public Property CustomerName As String
        Public Property CustomerEmail As String
        Public Property CustomerPhone As String
        Public Property CustomerMemberCode As String
        ''' <summary>The customer's address lines by name (ZipCode, Address1, Address2, Suburb, City, State).</summary>
        Public Property CustomerAddress As New Dictionary(Of String, String)
        Public Property Payments As New List(Of PaymentRecord)
        Public Property FailedPaymentAttempts As Integer
        ''' <summary>The card details of the web payment (OrderWP_str... columns), kept for 3-D Secure.</summary>
        Public Property WebPaymentData As New Dictionary(Of String, String)
        Public Property BookingNumber As Integer?
        Public Property ConfirmationEmailSent As Boolean

        Public Function Clone() As OrderRecord
            Dim copy = DirectCast(MemberwiseClone(), OrderRecord)
            copy.Sessions = Sessions.Select(Function(s) s.Clone()).ToList()
            copy.Deliveries = Deliveries.Select(Function(d) DirectCast(d.Clone(), DeliveryRecord)).ToList()
            copy.GiftStoreConcessions = GiftStoreConcessions.Select(Function(c) DirectCast(c.Clone(), ConcessionRecord)).ToList()
            copy.Payments = New List(Of PaymentRecord)(Payments)
            copy.WebPaymentData = New Dictionary(Of String, String)(WebPaymentData)
            copy.CustomerAddress = New Dictionary(Of String, String)(CustomerAddress)
            Return copy
        End Function
    End Class

    ''' <summary>A payment the gateway took for an order.</summary>
    Public Class PaymentRecord
        Public Property AmountInCents As Integer
        Public Property CardType As String
        Public Property MaskedCardNumber As String
        Public Property Reference As String
    End Class

    ''' <summary>
    ''' The payment gateway's set-up: the bank service web payments go through with its 3-D Secure
    ''' fields, the card numbers (by prefix) enrolled in 3-D Secure, and the issuer's page.
    ''' </summary>
    Public Class PaymentSettingsData
        Public Property BankService As String
        Public Property TwoPhase As String
        Public Property InputFields As String
        Public Property OutputFields As String
        Public Property ReturnFields As String
        Public Property ThreeDSecurePrefixes As New List(Of String)
        Public Property IssuerUrl As String
        ''' <summary>The gateway's page that takes a payment the buyer authorised at the gateway.</summary>
        Public Property LinkPage As String
        ''' <summary>Whether the card details are kept at the cinema, and the pages a web payment may return from.</summary>
        Public Property CardDetailsInVista As String
        Public Property ResultPages As String
    End Class

    ''' <summary>A member of a loyalty club, with their sign-in details and points balance.</summary>
    Public Class LoyaltyMemberData
        Public Property Id As String
        Public Property CardNumber As String
        Public Property Email As String
        Public Property Username As String
        Public Property Password As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property ClubId As Integer
        Public Property Points As Decimal
        ''' <summary>The member has activated their account; else ActivationCode is the code sent to them, once one is.</summary>
        Public Property Activated As Boolean
        Public Property ActivationCode As String
    End Class

    ''' <summary>A club's loyalty programme: the items that buy and renew a membership, and its members' item prices.</summary>
    Public Class LoyaltyProgramData
        Public Property ClubId As Integer
        Public Property JoinItemId As String
        Public Property RenewItemId As String
        Public ReadOnly Property MemberPrices As New List(Of PromotionItemData)
    End Class

    ''' <summary>A card saved in a loyalty member's wallet.</summary>
    Public Class WalletCardData
        Public Property Token As String
        Public Property MemberId As String
        Public Property CardType As String
        Public Property MaskedCardNumber As String
    End Class

    ''' <summary>A recipient of some of an order's items, with the sender's name and message.</summary>
    Public Class DeliveryRecord
        Public Property Code As String
        Public Property Name As String
        Public Property Email As String
        Public Property SenderName As String
        Public Property GiftMessage As String
        ''' <summary>Where posted items go.</summary>
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property Town As String
        Public Property Postcode As String
        Public Property Country As String

        Public Function Clone() As Object
            Return MemberwiseClone()
        End Function
    End Class

    ''' <summary>A site group and the cinemas in it.</summary>
    Public Class SiteGroupData
        Public Property Id As String
        Public Property Name As String
        Public Property CinemaIds As List(Of String)
    End Class

    ''' <summary>A way the cinema delivers items, and its fee.</summary>
    Public Class DeliveryMethodData
        Public Property Code As String
        Public Property Description As String
        Public Property DescriptionAlt As String
        Public Property FeeInCents As Integer
        Public Property IsElectronic As Boolean
    End Class

    Public Class OrderSessionRecord
        Public Property SessionId As Integer
        ''' <summary>"Y" once the visitor has chosen the session's seats.</summary>
        Public Property SeatSelectionDone As String = "N"
        Public Property Tickets As New List(Of TicketRecord)
        Public Property Concessions As New List(Of ConcessionRecord)

        Public Function Clone() As OrderSessionRecord
            Dim copy = DirectCast(MemberwiseClone(), OrderSessionRecord)
            copy.Tickets = Tickets.Select(Function(t) t.Clone()).ToList()
            copy.Concessions = Concessions.Select(Function(c) DirectCast(c.Clone(), ConcessionRecord)).ToList()
            Return copy
        End Function
    End Class

    ''' <summary>
    ''' Concession items of one kind in an order, sold with a session.
    ''' </summary>
    Public Class ConcessionRecord
        Public Property ItemId As String
        Public Property SessionId As Integer
        Public Property Quantity As Integer
        ''' <summary>The price of one, after any promotion.</summary>
        Public Property PriceInCents As Integer
        Public Property Description As String
        Public Property DescriptionAlt As String
        Public Property RecognitionId As Integer?
        Public Property PromotionCode As String
        ''' <summary>How many are paid with points instead of money (at the item's points price).</summary>
        Public Property DiscountQuantity As Integer
        ''' <summary>For a gift-store item: the delivery it goes with, whether it is a gift and whether it is sent by e-mail.</summary>
        Public Property DeliveryCode As String
        Public Property IsGift As Boolean
        Public Property IsElectronic As Boolean

        Public Function Clone() As Object
            Return MemberwiseClone()
        End Function
    End Class

    ''' <summary>
    ''' One ticket of an order. New until the sales server has booked it, then Ordered.
    ''' </summary>
    Public Class TicketRecord
        Public Property Id As Integer
        Public Property SessionId As Integer
        Public Property TicketTypeCode As String
        Public Property Description As String
        Public Property DescriptionAlt As String
        Public Property Category As String
        Public Property PriceInCents As Integer
        Public Property FeeInCents As Integer
        Public Property BookingFeeInCents As Integer
        Public Property SeatCount As Integer = 1
        Public Property AreaCategoryCode As String
        Public Property IsAllocatable As Boolean
        Public Property IsOrdered As Boolean
        ''' <summary>Seats held for the ticket, as "area|row|seat".</summary>
        Public Property Seats As New List(Of String)
        Public Property VoucherBarcode As String
        Public Property VoucherPIN As String
        Public Property LoyaltyRecognitionId As String
        Public Property MembershipName As String
        Public Property MemberCard As String
        Public Property MemberCardHash As String
        Public Property IsLoyaltyReward As Boolean
        Public Property LoyaltyPointsCost As Decimal
        ''' <summary>The ticket is paid with points instead of money (at its type's points price).</summary>
        Public Property DiscountApplied As Boolean

        Public Function Clone() As TicketRecord
            Dim copy = DirectCast(MemberwiseClone(), TicketRecord)
            copy.Seats = New List(Of String)(Seats)
            Return copy
        End Function
    End Class

    ''' <summary>A row of the error-log table, tblLogVistaWebClient.</summary>
    Public Class ErrorLogEntry
        Public Property Id As Integer
        Public Property Logged As Date
        Public Property ErrorNumber As Integer
        Public Property Message As String
        Public Property TicketDetail As String = ""
        Public Property Source As String
        Public Property AppId As String
        Public Property LoggingMethod As String
        Public Property SalesChannel As String
        Public Property ServerName As String
        Public Property Version As String
    End Class

End Namespace
