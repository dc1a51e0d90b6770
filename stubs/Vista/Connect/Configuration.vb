' Stand-in for the maker's Vista.Connect.Configuration library (not available here): only the types and members this site uses.
Imports Vista.Connect.WebClient.Interfaces

Namespace Connect.Configuration

    Public Interface IBillingAddressDisplayFieldSettings
    End Interface

    Public Interface IBillingAddressRequiredFieldSettings
    End Interface

    Public Interface IBusinessDaySettings
    End Interface

    Public Interface ICardCapturePaymentSettings
    End Interface

    Public Interface IConcessionSaleSettings
        ReadOnly Property AllowConcessionSales As Boolean
    End Interface

    Public Interface IDatabaseConnectionIdentifiers
    End Interface

    Public Interface IDeliveryAddressDisplayFieldSettings
    End Interface

    Public Interface IDeliveryAddressRequiredFieldSettings
    End Interface

    Public Interface ILanguageSettings
    End Interface

    Public Interface ILoyaltyCommunicationSettings
        ReadOnly Property LoyaltyDefaultCinemaId As String
        ReadOnly Property LoyaltyViaSalesServer As Boolean
        ReadOnly Property LoyaltyLocalSettings As String
        ReadOnly Property LoyaltyConnectionTimeoutInSeconds As Integer
    End Interface

    Public Interface ILoyaltyItemSettings
    End Interface

    Public Interface ILoyaltyPaymentSettings
    End Interface

    Public Interface IPrintAtHomeSettings
        ReadOnly Property BookingPrintFormat As PrintFormat
        ReadOnly Property PrintTemplateName As String
    End Interface

    Public Enum PrintFormat
        PaperTicket
        SinglePdf
    End Enum

    Public Interface IPrinterFriendlyShowtimesSettings
    End Interface

    Public Interface ISessionDisplaySettings
    End Interface

    Public Interface IThirdPartyMemberTicketsSettings
    End Interface

    Public Class BillingAddressFieldSettings
        Implements IBillingAddressDisplayFieldSettings, IBillingAddressRequiredFieldSettings
    End Class

    Public Class BusinessDaySettings
        Implements IBusinessDaySettings
    End Class

    Public Class CardCapturePaymentSettings
        Implements ICardCapturePaymentSettings
    End Class

    Public Class ConcessionSaleSettings
        Implements IConcessionSaleSettings

        Public ReadOnly Property AllowConcessionSales As Boolean Implements IConcessionSaleSettings.AllowConcessionSales
            Get
                Return ConfigurationManager.AppSettings("AllowConcessionSales") = "Y"
            End Get
        End Property
    End Class

    Public Class DatabaseConnectionIdentifiers
        Implements IDatabaseConnectionIdentifiers
    End Class

    Public Class DeliveryAddressFieldSettings
        Implements IDeliveryAddressDisplayFieldSettings, IDeliveryAddressRequiredFieldSettings
    End Class

    Public Class LanguageSettings
        Implements ILanguageSettings
    End Class

    ''' <summary>
    ''' How the site reaches the loyalty server, from the appSettings of the same names.
    ''' </summary>
    Public Class LoyaltyCommunicationSettings
        Implements ILoyaltyCommunicationSettings, IWebClientLoyaltyCommunicationSettings

        Public ReadOnly Property LoyaltyDefaultCinemaId As String Implements ILoyaltyCommunicationSettings.LoyaltyDefaultCinemaId
            Get
                Return If(ConfigurationManager.AppSettings("LoyaltyDefaultCinemaId"), "")
            End Get
        End Property

        Public ReadOnly Property LoyaltyViaSalesServer As Boolean Implements ILoyaltyCommunicationSettings.LoyaltyViaSalesServer
            Get
                Return ConfigurationManager.AppSettings("LoyaltyViaSalesServer") = "Y"
            End Get
        End Property

        Public ReadOnly Property LoyaltyLocalSettings As String Implements ILoyaltyCommunicationSettings.LoyaltyLocalSettings
            Get
                Return If(ConfigurationManager.AppSettings("LoyaltyLocalSettings"), "")
            End Get
        End Property

        Public ReadOnly Property LoyaltyConnectionTimeoutInSeconds As Integer Implements ILoyaltyCommunicationSettings.LoyaltyConnectionTimeoutInSeconds
            Get
                Return CInt(ConfigurationManager.AppSettings("LoyaltyConnectionTimeoutInSeconds"))
            End Get
        End Property
    End Class

    Public Class LoyaltyItemSettings
        Implements ILoyaltyItemSettings
    End Class

    Public Class LoyaltyPaymentSettings
        Implements ILoyaltyPaymentSettings
    End Class

    ''' <summary>How print-at-home bookings print: system settings BookingPrintFormat and PrintAtHomeTemplate.</summary>
    Public Class PrintAtHomeSettings
        Implements IPrintAtHomeSettings

        Public ReadOnly Property BookingPrintFormat As PrintFormat Implements IPrintAtHomeSettings.BookingPrintFormat
            Get
                Return DirectCast([Enum].Parse(GetType(PrintFormat), StandIn.CinemaServer.Current.GetSetting("BookingPrintFormat")), PrintFormat)
            End Get
        End Property

        Public ReadOnly Property PrintTemplateName As String Implements IPrintAtHomeSettings.PrintTemplateName
            Get
                Return StandIn.CinemaServer.Current.GetSetting("PrintAtHomeTemplate")
            End Get
        End Property
    End Class

    Public Class PrinterFriendlyShowtimesSettings
        Implements IPrinterFriendlyShowtimesSettings
    End Class

    Public Class SessionDisplaySettings
        Implements ISessionDisplaySettings
    End Class

    Public Class ThirdPartyMemberTicketsSettings
        Implements IThirdPartyMemberTicketsSettings
    End Class

    Public Interface IConnectSeatingSettings
        ReadOnly Property DisplaySofaSeats As Boolean
        ReadOnly Property AutomateSeatSelectionForSofaSeating As Boolean
    End Interface

    ''' <summary>
    ''' How the seat plan treats sofas: the appSettings DisplaySofaSeats and
    ''' AutomateSeatSelectionForSofaSeating ("Y" for on).
    ''' </summary>
    Public Class ConnectSeatingSettings
        Implements IConnectSeatingSettings

        Public ReadOnly Property DisplaySofaSeats As Boolean Implements IConnectSeatingSettings.DisplaySofaSeats
            Get
                Return ConfigurationManager.AppSettings("DisplaySofaSeats") = "Y"
            End Get
        End Property

        Public ReadOnly Property AutomateSeatSelectionForSofaSeating As Boolean Implements IConnectSeatingSettings.AutomateSeatSelectionForSofaSeating
            Get
                Return ConfigurationManager.AppSettings("AutomateSeatSelectionForSofaSeating") = "Y"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' How a typed voucher barcode is cased before it is looked up.
    ''' </summary>
    Public Enum VoucherTextFormat
        BarcodeTextTypeAsEntered
        BarcodeTextTypeUpper
        BarcodeTextTypeLower
    End Enum

End Namespace
