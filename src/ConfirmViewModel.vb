' Holds what a booking confirmation view renders: flags, error text, payment options and a nested
' shop section with gift and address details. The caller sets the stored properties. The read-only
' properties derive display decisions from PaymentMethods and PaymentErrorMessage, so
' PaymentMethods must be assigned before HasCardWallet or IsDisplayingPaymentMethods is read.
Imports System
Imports System.Linq
Imports Vista.Web.Metadata
Imports Vista.Connect
Imports Vista.Connect.WebClient

Public Class ConfirmViewModel

    Public Property IsSmsConfirmationEnabled As Boolean
    Public Property IsMultiSessionAllowed As Boolean
    Public Property ErrorMessage As String

    Public Property PaymentErrorMessage As String
    Public Property PaymentMethods As PaymentMethods
    Public Property DisplayPostageDetails As Boolean
    Public Property DisplayGiftWrappingDetails As Boolean
    Public Property Shop As ShopViewModel

    Public Property ConfirmOrderFields As ConfirmOrderFields
    Public Property FieldMetadata As FieldMetadata(Of ConfirmOrderFields)

    ''' <summary>
    ''' Nullable, so an unknown balance stays distinct from a zero balance.
    ''' </summary>
    Public Property GiftCardBalance As Decimal?

    Public ReadOnly Property HasCardWallet As Boolean
        Get
            Return PaymentMethods.CardWallets.Any()
        End Get
    End Property

    Public ReadOnly Property HasPaymentError As Boolean
        Get
            ' Both Nothing and an empty string count as no payment error.
            Return Not String.IsNullOrEmpty(PaymentErrorMessage)
        End Get
    End Property

    Public ReadOnly Property IsDisplayingPaymentMethods As Boolean
        Get
            ' True when any gift card, loyalty or card wallet option applies, or when more than
            ' one payment method exists; with NumberOfPaymentMethods = 1 and every flag off and no
            ' wallets, the result is False.
            Return _
                PaymentMethods.GiftCardPaymentsAreAllowed OrElse
                PaymentMethods.IsLoyaltyGiftCard OrElse
                PaymentMethods.GiftCardPaymentsAreAllowed OrElse
                PaymentMethods.LoyaltyBalanceAsPayTypeAllowed OrElse
                PaymentMethods.CardWallets.Any() OrElse
                PaymentMethods.NumberOfPaymentMethods > 1
        End Get
    End Property

    Public Property LoyaltyCardNumber As String
    
End Class


''' <summary>
''' Shop part of the confirmation: gift options plus billing and delivery addresses, each address
''' paired with its field metadata.
''' </summary>
Public Class ShopViewModel

    Public Property GiftMessage As String
    Public Property IsGiftWrapped As Boolean

    Public Property BillingAddressFields  As OrderDeliveryAddress
    Public Property BillingAddressMetaData As FieldMetadata(Of OrderDeliveryAddress)

    Public Property DeliveryAddressFields As OrderDeliveryAddress
    Public Property DeliveryAddressMetaData As FieldMetadata(Of OrderDeliveryAddress)

    Public Property IsDeliverySameAsBilling As Boolean
End Class
