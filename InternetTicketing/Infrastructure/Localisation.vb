Imports Vista.Web.Language

Namespace Infrastructure.Localisation

    ''' <summary>
    ''' Texts of section [ErrorPage] in the language files.
    ''' </summary>
    Public Class ErrorPage
        ''' <summary>
        ''' Every ErrorPage property funnels through this helper, which passes the fixed section
        ''' "ErrorPage" and the given key to LanguageManager.GetText, so reading ErrorPage.Sorry
        ''' becomes GetText("ErrorPage", "Sorry"). Nothing is cached in this class, so each read
        ''' makes a fresh lookup and returns whatever LanguageManager yields at that moment.
        ''' </summary>
        Private Shared Function Text(key As String) As String
            Return LanguageManager.GetText("ErrorPage", key)
        End Function

        ''' <summary>
        ''' The key string is the same word as the property name. If the property is renamed, the
        ''' string passed to Text must keep matching the entry in the language files, or the getter
        ''' will ask for a different entry.
        ''' </summary>
        Public Shared ReadOnly Property Sorry As String
            Get
                Return Text("Sorry")
            End Get
        End Property

        ''' <summary>
        ''' Error is a Visual Basic keyword, so the property name is bracketed. Callers still write
        ''' ErrorPage.Error, and the key sent to the lookup is the plain string "Error".
        ''' </summary>
        Public Shared ReadOnly Property [Error] As String
            Get
                Return Text("Error")
            End Get
        End Property

        Public Shared ReadOnly Property MaxPaymentAttempts As String
            Get
                Return Text("MaxPaymentAttempts")
            End Get
        End Property

        ''' <summary>
        ''' There is no setter, so these texts cannot be replaced by assignment at run time. They
        ''' change only through what LanguageManager returns for the section and key.
        ''' </summary>
        Public Shared ReadOnly Property SessionNotExist As String
            Get
                Return Text("SessionNotExist")
            End Get
        End Property

        Public Shared ReadOnly Property NoTickets As String
            Get
                Return Text("NoTickets")
            End Get
        End Property

        Public Shared ReadOnly Property ClosedCinema As String
            Get
                Return Text("ClosedCinema")
            End Get
        End Property

        Public Shared ReadOnly Property ClosedSite As String
            Get
                Return Text("ClosedSite")
            End Get
        End Property

        Public Shared ReadOnly Property CreatePdf As String
            Get
                Return Text("CreatePdf")
            End Get
        End Property

        Public Shared ReadOnly Property OrderDeleted As String
            Get
                Return Text("OrderDeleted")
            End Get
        End Property

        ''' <summary>
        ''' BankError, WebError, CinemaError and ConnectorCommError are four separate keys, so each
        ''' can be worded differently in every language file. Which one appears depends only on
        ''' which property the caller reads.
        ''' </summary>
        Public Shared ReadOnly Property BankError As String
            Get
                Return Text("BankError")
            End Get
        End Property

        Public Shared ReadOnly Property WebError As String
            Get
                Return Text("WebError")
            End Get
        End Property

        Public Shared ReadOnly Property PrePaymentError As String
            Get
                Return Text("PrePaymentError")
            End Get
        End Property

        Public Shared ReadOnly Property CinemaError As String
            Get
                Return Text("CinemaError")
            End Get
        End Property

        Public Shared ReadOnly Property ConnectorCommError As String
            Get
                Return Text("ConnectorCommError")
            End Get
        End Property

        ''' <summary>
        ''' This getter returns only the text. This class does not build a link or decide when a
        ''' retry is offered.
        ''' </summary>
        Public Shared ReadOnly Property TryAgain As String
            Get
                Return Text("TryAgain")
            End Get
        End Property

        ''' <summary>
        ''' This is the last key of the ErrorPage section read here. Adding a new error text means
        ''' adding both a property here and the matching entry under the ErrorPage heading of each
        ''' language file.
        ''' </summary>
        Public Shared ReadOnly Property ReturnToHomePage As String
            Get
                Return Text("ReturnToHomePage")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Texts of section [Shared] in the language files.
    ''' </summary>
    Public Class [Shared]
        ''' <summary>
        ''' The class name is bracketed because Shared is a Visual Basic keyword. Code refers to it
        ''' as [Shared] or by its qualified name, while its lookup uses the plain section string
        ''' "Shared".
        ''' </summary>
        Private Shared Function Text(key As String) As String
            Return LanguageManager.GetText("Shared", key)
        End Function

        ''' <summary>
        ''' This section has a single key here. It is read with section "Shared", so an entry of the
        ''' same name under any other section heading is not what this property returns.
        ''' </summary>
        Public Shared ReadOnly Property SeatNotAllocated As String
            Get
                Return Text("SeatNotAllocated")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Texts of section [SelectTickets] in the language files.
    ''' </summary>
    Public Class SelectTickets
        ''' <summary>
        ''' This helper holds the same pattern for the SelectTickets section; for example,
        ''' SelectTickets.NoVoucherEntered resolves through GetText("SelectTickets",
        ''' "NoVoucherEntered"). The class only reads texts and is separate from
        ''' Breadcrumb.Step.SelectTickets, which is an enum member with the value 1.
        ''' </summary>
        Private Shared Function Text(key As String) As String
            Return LanguageManager.GetText("SelectTickets", key)
        End Function

        ''' <summary>
        ''' TicketCategoryStandard and TicketCategoryLoyalty are separate keys, so each category
        ''' heading is looked up on its own and may differ per language.
        ''' </summary>
        Public Shared ReadOnly Property TicketCategoryStandard As String
            Get
                Return Text("TicketCategoryStandard")
            End Get
        End Property

        Public Shared ReadOnly Property TicketCategoryLoyalty As String
            Get
                Return Text("TicketCategoryLoyalty")
            End Get
        End Property

        ''' <summary>
        ''' MaxTicketQtyPerOrderExceeded and MaxDynamicallyPricedTicketQtyPerOrderExceeded are
        ''' distinct keys. This class enforces no quantity limit; it only supplies the wording a
        ''' caller picks.
        ''' </summary>
        Public Shared ReadOnly Property MaxTicketQtyPerOrderExceeded As String
            Get
                Return Text("MaxTicketQtyPerOrderExceeded")
            End Get
        End Property

        Public Shared ReadOnly Property InsufficientLoyaltyPoints As String
            Get
                Return Text("InsufficientLoyaltyPoints")
            End Get
        End Property

        Public Shared ReadOnly Property MaxMemberCardTicketQtyExceeded As String
            Get
                Return Text("MaxMemberCardTicketQtyExceeded")
            End Get
        End Property

        Public Shared ReadOnly Property MaxMemberCardTicketTypesExceeded As String
            Get
                Return Text("MaxMemberCardTicketTypesExceeded")
            End Get
        End Property

        Public Shared ReadOnly Property MaxDynamicallyPricedTicketQtyPerOrderExceeded As String
            Get
                Return Text("MaxDynamicallyPricedTicketQtyPerOrderExceeded")
            End Get
        End Property

        Public Shared ReadOnly Property MemberTicketsMustBeOrderedSeperately As String
            Get
                Return Text("MemberTicketsMustBeOrderedSeperately")
            End Get
        End Property

        Public Shared ReadOnly Property TicketPromotionsNotValid As String
            Get
                Return Text("TicketPromotionsNotValid")
            End Get
        End Property

        ''' <summary>
        ''' Like every getter here, it performs no validation of card numbers. It returns the text
        ''' stored under this key for the caller to display.
        ''' </summary>
        Public Shared ReadOnly Property ThirdPartyMemberTicketCardNumberRequired As String
            Get
                Return Text("ThirdPartyMemberTicketCardNumberRequired")
            End Get
        End Property

        Public Shared ReadOnly Property InsufficientTicketsRemainingForSession As String
            Get
                Return Text("InsufficientTicketsRemainingForSession")
            End Get
        End Property

        Public Shared ReadOnly Property MustLoginToUseLoyaltyTickets As String
            Get
                Return Text("MustLoginToUseLoyaltyTickets")
            End Get
        End Property

        Public Shared ReadOnly Property UnableToAllocateAllSeatsInASingleRow As String
            Get
                Return Text("UnableToAllocateAllSeatsInASingleRow")
            End Get
        End Property

        Public Shared ReadOnly Property DynamicTicketUnavailableForSale As String
            Get
                Return Text("DynamicTicketUnavailableForSale")
            End Get
        End Property

        Public Shared ReadOnly Property UnableToValidateBarcode As String
            Get
                Return Text("UnableToValidateBarcode")
            End Get
        End Property

        ''' <summary>
        ''' VoucherBarcodeAlreadyExistsInOrder, InvalidVoucherBarcode and the other voucher keys are
        ''' independent entries. The message shown is chosen by whichever property the caller reads,
        ''' not by any check made in this class.
        ''' </summary>
        Public Shared ReadOnly Property VoucherBarcodeAlreadyExistsInOrder As String
            Get
                Return Text("VoucherBarcodeAlreadyExistsInOrder")
            End Get
        End Property

        Public Shared ReadOnly Property InvalidVoucherBarcode As String
            Get
                Return Text("InvalidVoucherBarcode")
            End Get
        End Property

        Public Shared ReadOnly Property VoucherBarcodeIsNotAvailableForSalesChannel As String
            Get
                Return Text("VoucherBarcodeIsNotAvailableForSalesChannel")
            End Get
        End Property

        Public Shared ReadOnly Property CannotUseVoucherBarcodeCompTicket As String
            Get
                Return Text("CannotUseVoucherBarcodeCompTicket")
            End Get
        End Property

        Public Shared ReadOnly Property MustLoginToUseVoucherTicket As String
            Get
                Return Text("MustLoginToUseVoucherTicket")
            End Get
        End Property

        Public Shared ReadOnly Property NoVoucherEntered As String
            Get
                Return Text("NoVoucherEntered")
            End Get
        End Property

        ''' <summary>
        ''' This is the last key of the SelectTickets section read here. Each read again goes
        ''' through Text, so a change in what LanguageManager returns shows up on the next access.
        ''' </summary>
        Public Shared ReadOnly Property InvalidVoucherPIN As String
            Get
                Return Text("InvalidVoucherPIN")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Texts of section [SelectSeats] in the language files.
    ''' </summary>
    Public Class SelectSeats
        ''' <summary>
        ''' This helper reads from the SelectSeats section. SelectSeats.ValidationSingleGap, for
        ''' example, becomes GetText("SelectSeats", "ValidationSingleGap"). The class is unrelated
        ''' to Breadcrumb.Step.SelectSeats, which is an enum member with the value 2.
        ''' </summary>
        Private Shared Function Text(key As String) As String
            Return LanguageManager.GetText("SelectSeats", key)
        End Function

        ''' <summary>
        ''' ErrorContactingCinema, ErrorGettingSeats and the two ErrorSeatsNotAvailable keys are
        ''' looked up separately, so each failure can carry its own wording.
        ''' </summary>
        Public Shared ReadOnly Property ErrorContactingCinema As String
            Get
                Return Text("ErrorContactingCinema")
            End Get
        End Property

        Public Shared ReadOnly Property ErrorGettingSeats As String
            Get
                Return Text("ErrorGettingSeats")
            End Get
        End Property

        Public Shared ReadOnly Property ErrorSeatsNotAvailable As String
            Get
                Return Text("ErrorSeatsNotAvailable")
            End Get
        End Property

        Public Shared ReadOnly Property ErrorSeatsNotAvailableForReservation As String
            Get
                Return Text("ErrorSeatsNotAvailableForReservation")
            End Get
        End Property

        ''' <summary>
        ''' The Validation keys hold message texts only. This class does not evaluate seat layouts;
        ''' the caller decides which rule failed and reads the matching property.
        ''' </summary>
        Public Shared ReadOnly Property ValidationWheelchair As String
            Get
                Return Text("ValidationWheelchair")
            End Get
        End Property

        Public Shared ReadOnly Property ValidationInvalidSeat As String
            Get
                Return Text("ValidationInvalidSeat")
            End Get
        End Property

        Public Shared ReadOnly Property ValidationInvalidArea As String
            Get
                Return Text("ValidationInvalidArea")
            End Get
        End Property

        Public Shared ReadOnly Property ValidationFillSofa As String
            Get
                Return Text("ValidationFillSofa")
            End Get
        End Property

        ''' <summary>
        ''' ValidationSingleGap and ValidationSingleGapSold are two entries, so the language files
        ''' can word the two cases differently.
        ''' </summary>
        Public Shared ReadOnly Property ValidationSingleGap As String
            Get
                Return Text("ValidationSingleGap")
            End Get
        End Property

        Public Shared ReadOnly Property ValidationSingleGapSold As String
            Get
                Return Text("ValidationSingleGapSold")
            End Get
        End Property

        ''' <summary>
        ''' The three companion-seat keys (this one and the two Warn keys after it) are separate
        ''' entries. Reading one never reads or combines the others.
        ''' </summary>
        Public Shared ReadOnly Property ValidationRequireWheelchairToBuyCompanionSeat As String
            Get
                Return Text("ValidationRequireWheelchairToBuyCompanionSeat")
            End Get
        End Property

        Public Shared ReadOnly Property WarnCompanionSeatsRemovedWithWheelchair As String
            Get
                Return Text("WarnCompanionSeatsRemovedWithWheelchair")
            End Get
        End Property

        Public Shared ReadOnly Property WarnWhenPurchasingCompanionSeatWithoutWheelchairSeat As String
            Get
                Return Text("WarnWhenPurchasingCompanionSeatWithoutWheelchairSeat")
            End Get
        End Property

        ''' <summary>
        ''' ValidationNumberOfSeats and ValidationMultipleNumberOfSeats are distinct keys. Any count
        ''' placed into the text is filled in by the caller, because Text returns the raw entry and
        ''' does no formatting.
        ''' </summary>
        Public Shared ReadOnly Property ValidationNumberOfSeats As String
            Get
                Return Text("ValidationNumberOfSeats")
            End Get
        End Property

        Public Shared ReadOnly Property ValidationMultipleNumberOfSeats As String
            Get
                Return Text("ValidationMultipleNumberOfSeats")
            End Get
        End Property

        Public Shared ReadOnly Property ValidationAllSeatsChosen As String
            Get
                Return Text("ValidationAllSeatsChosen")
            End Get
        End Property

        Public Shared ReadOnly Property ValidationUnallocatedArea As String
            Get
                Return Text("ValidationUnallocatedArea")
            End Get
        End Property

        Public Shared ReadOnly Property ValidationSinglePartiallyFilledSofa As String
            Get
                Return Text("ValidationSinglePartiallyFilledSofa")
            End Get
        End Property

        ''' <summary>
        ''' ValidationChangeAreaGeneric and ValidationChangeAreaSpecific both come back unformatted.
        ''' If the specific text needs an area name, the caller must supply it, because nothing here
        ''' substitutes values.
        ''' </summary>
        Public Shared ReadOnly Property ValidationChangeAreaGeneric As String
            Get
                Return Text("ValidationChangeAreaGeneric")
            End Get
        End Property

        Public Shared ReadOnly Property ValidationChangeAreaSpecific As String
            Get
                Return Text("ValidationChangeAreaSpecific")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Texts of section [Concession] in the language files.
    ''' </summary>
    Public Class Concession
        ''' <summary>
        ''' This helper reads from the Concession section. The same key can exist in several
        ''' sections: ErrorMaxItem here calls GetText("Concession", "ErrorMaxItem"), while
        ''' Shop.ErrorMaxItem calls GetText("Shop", "ErrorMaxItem").
        ''' </summary>
        Private Shared Function Text(key As String) As String
            Return LanguageManager.GetText("Concession", key)
        End Function

        ''' <summary>
        ''' This key shares its name with Shop.ErrorMaxItem, but the section argument differs, so
        ''' the two properties read independent entries and changing one leaves the other untouched.
        ''' </summary>
        Public Shared ReadOnly Property ErrorMaxItem As String
            Get
                Return Text("ErrorMaxItem")
            End Get
        End Property

        Public Shared ReadOnly Property ErrorMaxValue As String
            Get
                Return Text("ErrorMaxValue")
            End Get
        End Property

        Public Shared ReadOnly Property ErrorMissingItem As String
            Get
                Return Text("ErrorMissingItem")
            End Get
        End Property

        ''' <summary>
        ''' This getter returns only the message. This class does not check membership; that
        ''' decision belongs to whichever caller reads it.
        ''' </summary>
        Public Shared ReadOnly Property ErrorMemberOnly As String
            Get
                Return Text("ErrorMemberOnly")
            End Get
        End Property

        ''' <summary>
        ''' ErrorLoading and ErrorConcessionLoad are two distinct keys in the Concession section, so
        ''' they can hold different texts even though both are read the same way.
        ''' </summary>
        Public Shared ReadOnly Property ErrorLoading As String
            Get
                Return Text("ErrorLoading")
            End Get
        End Property

        Public Shared ReadOnly Property ErrorConcessionLoad As String
            Get
                Return Text("ErrorConcessionLoad")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Texts of section [OrderCart] in the language files.
    ''' </summary>
    Public Class OrderCart
        ''' <summary>
        ''' This helper reads from the OrderCart section with the same one-line delegation. Its
        ''' three keys are resolved on each access, with no stored copy.
        ''' </summary>
        Private Shared Function Text(key As String) As String
            Return LanguageManager.GetText("OrderCart", key)
        End Function

        Public Shared ReadOnly Property PaymentInProgress As String
            Get
                Return Text("PaymentInProgress")
            End Get
        End Property

        Public Shared ReadOnly Property CinemaNotInOrder As String
            Get
                Return Text("CinemaNotInOrder")
            End Get
        End Property

        ''' <summary>
        ''' The property reports no state of an order. It returns the text that a caller shows once
        ''' it has found the order changed.
        ''' </summary>
        Public Shared ReadOnly Property OrderModified As String
            Get
                Return Text("OrderModified")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Texts of section [Timeout] in the language files.
    ''' </summary>
    Public Class Timeout
        ''' <summary>
        ''' This helper reads from the Timeout section. Within this namespace the class name Timeout
        ''' refers to this text class, so code here that wants another type named Timeout has to
        ''' qualify it.
        ''' </summary>
        Private Shared Function Text(key As String) As String
            Return LanguageManager.GetText("Timeout", key)
        End Function

        ''' <summary>
        ''' TimeoutMessage and HomeButton are separate keys, so the message and the button caption
        ''' are worded independently per language file.
        ''' </summary>
        Public Shared ReadOnly Property TimeoutMessage As String
            Get
                Return Text("TimeoutMessage")
            End Get
        End Property

        Public Shared ReadOnly Property HomeButton As String
            Get
                Return Text("HomeButton")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Texts of section [Confirm] in the language files.
    ''' </summary>
    Public Class Confirm
        ''' <summary>
        ''' This helper reads from the Confirm section. The class is unrelated to
        ''' Breadcrumb.Step.Confirm, which is the enum value 4; this class only supplies texts.
        ''' </summary>
        Private Shared Function Text(key As String) As String
            Return LanguageManager.GetText("Confirm", key)
        End Function

        Public Shared ReadOnly Property UnpaidBookingsNoLongerAllowed As String
            Get
                Return Text("UnpaidBookingsNoLongerAllowed")
            End Get
        End Property

        ''' <summary>
        ''' ConfirmOrderErrors is one key for the section. Any list of individual errors shown with
        ''' it is produced by the caller, not by this property.
        ''' </summary>
        Public Shared ReadOnly Property ConfirmOrderErrors As String
            Get
                Return Text("ConfirmOrderErrors")
            End Get
        End Property

        Public Shared ReadOnly Property LoyaltyMemberIsBannedFromMakingUnpaidBookings As String
            Get
                Return Text("LoyaltyMemberIsBannedFromMakingUnpaidBookings")
            End Get
        End Property

        ''' <summary>
        ''' The two Loyalty keys in this section are read under "Confirm", not under the
        ''' LoyaltySignIn or LoyaltyRewardShop sections, so their entries belong under the Confirm
        ''' heading of the language files.
        ''' </summary>
        Public Shared ReadOnly Property LoyaltyMembershipNotFoundForCardNumber As String
            Get
                Return Text("LoyaltyMembershipNotFoundForCardNumber")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Texts of section [PaymentError] in the language files.
    ''' </summary>
    Public Class PaymentError
        ''' <summary>
        ''' This helper reads from the PaymentError section. PaymentDeclined, for example, becomes
        ''' GetText("PaymentError", "PaymentDeclined").
        ''' </summary>
        Private Shared Function Text(key As String) As String
            Return LanguageManager.GetText("PaymentError", key)
        End Function

        ''' <summary>
        ''' PaymentResultErrorPostCharge, PaymentResultErrorDuplicatePayment and PaymentResultError
        ''' are three keys. Choosing among them by payment outcome happens in the caller; this class
        ''' only returns the wording.
        ''' </summary>
        Public Shared ReadOnly Property PaymentResultErrorPostCharge As String
            Get
                Return Text("PaymentResultErrorPostCharge")
            End Get
        End Property

        Public Shared ReadOnly Property PaymentResultErrorDuplicatePayment As String
            Get
                Return Text("PaymentResultErrorDuplicatePayment")
            End Get
        End Property

        Public Shared ReadOnly Property PaymentResultError As String
            Get
                Return Text("PaymentResultError")
            End Get
        End Property

        ''' <summary>
        ''' This getter makes no payment call. Like every property here, it is a plain read of one
        ''' text entry.
        ''' </summary>
        Public Shared ReadOnly Property PaymentDeclined As String
            Get
                Return Text("PaymentDeclined")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Texts of section [Shop] in the language files.
    ''' </summary>
    Public Class Shop
        ''' <summary>
        ''' This helper reads from the Shop section. Its ErrorMaxItem and ErrorMaxValue share names
        ''' with keys in Concession but resolve to separate entries because the section string
        ''' differs.
        ''' </summary>
        Private Shared Function Text(key As String) As String
            Return LanguageManager.GetText("Shop", key)
        End Function

        ''' <summary>
        ''' This reads GetText("Shop", "ErrorMaxItem"). Editing the Concession entry of the same
        ''' name does not change what this returns.
        ''' </summary>
        Public Shared ReadOnly Property ErrorMaxItem As String
            Get
                Return Text("ErrorMaxItem")
            End Get
        End Property

        Public Shared ReadOnly Property ErrorMaxValue As String
            Get
                Return Text("ErrorMaxValue")
            End Get
        End Property

        ''' <summary>
        ''' ErrorItemNoLongerAvailable exists only in this section here. Concession has no property
        ''' reading a key of this name.
        ''' </summary>
        Public Shared ReadOnly Property ErrorItemNoLongerAvailable As String
            Get
                Return Text("ErrorItemNoLongerAvailable")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Texts of section [AssignGift] in the language files.
    ''' </summary>
    Public Class AssignGift
        ''' <summary>
        ''' This helper reads from the AssignGift section. Its four properties return label captions
        ''' only and hold no entered values.
        ''' </summary>
        Private Shared Function Text(key As String) As String
            Return LanguageManager.GetText("AssignGift", key)
        End Function

        ''' <summary>
        ''' LabelRecipient, LabelEmail, LabelSender and LabelGiftMessage are separate keys, so each
        ''' form label can be translated on its own.
        ''' </summary>
        Public Shared ReadOnly Property LabelRecipient As String
            Get
                Return Text("LabelRecipient")
            End Get
        End Property

        Public Shared ReadOnly Property LabelEmail As String
            Get
                Return Text("LabelEmail")
            End Get
        End Property

        Public Shared ReadOnly Property LabelSender As String
            Get
                Return Text("LabelSender")
            End Get
        End Property

        Public Shared ReadOnly Property LabelGiftMessage As String
            Get
                Return Text("LabelGiftMessage")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Texts of section [LoyaltySignIn] in the language files.
    ''' </summary>
    Public Class LoyaltySignIn
        ''' <summary>
        ''' This helper reads from the LoyaltySignIn section. Login, for example, becomes
        ''' GetText("LoyaltySignIn", "Login"), and each read repeats the lookup.
        ''' </summary>
        Private Shared Function Text(key As String) As String
            Return LanguageManager.GetText("LoyaltySignIn", key)
        End Function

        ''' <summary>
        ''' TitleText1 and TitleText2 are two independent entries. How they are arranged on a page
        ''' is up to the caller.
        ''' </summary>
        Public Shared ReadOnly Property TitleText1 As String
            Get
                Return Text("TitleText1")
            End Get
        End Property

        Public Shared ReadOnly Property TitleText2 As String
            Get
                Return Text("TitleText2")
            End Get
        End Property

        Public Shared ReadOnly Property Login As String
            Get
                Return Text("Login")
            End Get
        End Property

        ''' <summary>
        ''' SignInRequiredBlurb and SignInOptionalBlurb are both returned unconditionally. Which one
        ''' applies is decided by the caller, since nothing here knows whether sign-in is required.
        ''' </summary>
        Public Shared ReadOnly Property SignInRequiredBlurb As String
            Get
                Return Text("SignInRequiredBlurb")
            End Get
        End Property

        Public Shared ReadOnly Property SignInOptionalBlurb As String
            Get
                Return Text("SignInOptionalBlurb")
            End Get
        End Property

        Public Shared ReadOnly Property ForgotPassword As String
            Get
                Return Text("ForgotPassword")
            End Get
        End Property

        ''' <summary>
        ''' This property returns only the caption. The sign-up address comes separately from
        ''' SignInUserInterfaceService.GetSignUpOptions, which takes it from the browsing-pages
        ''' configuration.
        ''' </summary>
        Public Shared ReadOnly Property SignUp As String
            Get
                Return Text("SignUp")
            End Get
        End Property

        Public Shared ReadOnly Property Logout As String
            Get
                Return Text("Logout")
            End Get
        End Property

        Public Shared ReadOnly Property SignedInMessage As String
            Get
                Return Text("SignedInMessage")
            End Get
        End Property

        ''' <summary>
        ''' Email and Username are separate keys, so a page showing one field label reads the
        ''' matching property. This class does not know which credential a site uses.
        ''' </summary>
        Public Shared ReadOnly Property Email As String
            Get
                Return Text("Email")
            End Get
        End Property

        Public Shared ReadOnly Property Username As String
            Get
                Return Text("Username")
            End Get
        End Property

        Public Shared ReadOnly Property Password As String
            Get
                Return Text("Password")
            End Get
        End Property

        ''' <summary>
        ''' SignInFailed is a fixed text. No details of the failed attempt pass through this
        ''' property.
        ''' </summary>
        Public Shared ReadOnly Property SignInFailed As String
            Get
                Return Text("SignInFailed")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Texts of section [LoyaltyRewardShop] in the language files.
    ''' </summary>
    Public Class LoyaltyRewardShop
        ''' <summary>
        ''' This helper reads from the LoyaltyRewardShop section, which holds the largest set of
        ''' keys here. Each property below maps its own name to a GetText("LoyaltyRewardShop", name)
        ''' call.
        ''' </summary>
        Private Shared Function Text(key As String) As String
            Return LanguageManager.GetText("LoyaltyRewardShop", key)
        End Function

        ''' <summary>
        ''' The three Kiosk keys and KioskBack live in this section alongside the web texts, so
        ''' kiosk and web wording share one section heading in the language files.
        ''' </summary>
        Public Shared ReadOnly Property KioskInvalidCredentials As String
            Get
                Return Text("KioskInvalidCredentials")
            End Get
        End Property

        Public Shared ReadOnly Property KioskTitle As String
            Get
                Return Text("KioskTitle")
            End Get
        End Property

        Public Shared ReadOnly Property KioskBlurb As String
            Get
                Return Text("KioskBlurb")
            End Get
        End Property

        Public Shared ReadOnly Property CancelButton As String
            Get
                Return Text("CancelButton")
            End Get
        End Property

        ''' <summary>
        ''' TimeOfUpdate, PointsBalance and ConfirmationPointsBalance return label texts only.
        ''' Balances and times shown with them come from the caller.
        ''' </summary>
        Public Shared ReadOnly Property TimeOfUpdate As String
            Get
                Return Text("TimeOfUpdate")
            End Get
        End Property

        Public Shared ReadOnly Property PointsBalance As String
            Get
                Return Text("PointsBalance")
            End Get
        End Property

        Public Shared ReadOnly Property UnexpectedPageError As String
            Get
                Return Text("UnexpectedPageError")
            End Get
        End Property

        Public Shared ReadOnly Property PointsCost As String
            Get
                Return Text("PointsCost")
            End Get
        End Property

        Public Shared ReadOnly Property Expiry As String
            Get
                Return Text("Expiry")
            End Get
        End Property

        Public Shared ReadOnly Property NotApplicable As String
            Get
                Return Text("NotApplicable")
            End Get
        End Property

        Public Shared ReadOnly Property Remaining As String
            Get
                Return Text("Remaining")
            End Get
        End Property

        Public Shared ReadOnly Property RedeemButton As String
            Get
                Return Text("RedeemButton")
            End Get
        End Property

        ''' <summary>
        ''' UnexpectedError and UnexpectedPageError are two distinct keys in this section and may
        ''' hold different wording.
        ''' </summary>
        Public Shared ReadOnly Property UnexpectedError As String
            Get
                Return Text("UnexpectedError")
            End Get
        End Property

        Public Shared ReadOnly Property UnavilableError As String
            Get
                Return Text("UnavilableError")
            End Get
        End Property

        Public Shared ReadOnly Property RedemptionSuccessfulMessage As String
            Get
                Return Text("RedemptionSuccessfulMessage")
            End Get
        End Property

        Public Shared ReadOnly Property InsufficientPointsError As String
            Get
                Return Text("InsufficientPointsError")
            End Get
        End Property

        ''' <summary>
        ''' PickupDateMessage and PickupDateMessageSingular are separate entries. This class never
        ''' chooses between them by count, so the caller must read the right one.
        ''' </summary>
        Public Shared ReadOnly Property PickupDateMessage As String
            Get
                Return Text("PickupDateMessage")
            End Get
        End Property

        Public Shared ReadOnly Property PickupDateMessageSingular As String
            Get
                Return Text("PickupDateMessageSingular")
            End Get
        End Property

        Public Shared ReadOnly Property PickupLocationBlurb As String
            Get
                Return Text("PickupLocationBlurb")
            End Get
        End Property

        ''' <summary>
        ''' ConfirmationTitle and ConfirmationBlurb are independent keys. Both are read fresh on
        ''' each access, like every property in this file.
        ''' </summary>
        Public Shared ReadOnly Property ConfirmationTitle As String
            Get
                Return Text("ConfirmationTitle")
            End Get
        End Property

        Public Shared ReadOnly Property ConfirmationBlurb As String
            Get
                Return Text("ConfirmationBlurb")
            End Get
        End Property

        Public Shared ReadOnly Property Item As String
            Get
                Return Text("Item")
            End Get
        End Property

        Public Shared ReadOnly Property ConfirmationPointsBalance As String
            Get
                Return Text("ConfirmationPointsBalance")
            End Get
        End Property

        Public Shared ReadOnly Property PickupLocation As String
            Get
                Return Text("PickupLocation")
            End Get
        End Property

        Public Shared ReadOnly Property ConfirmButton As String
            Get
                Return Text("ConfirmButton")
            End Get
        End Property

        ''' <summary>
        ''' PickupLocationRequired is only a message. Enforcing that a location was chosen is left
        ''' to the caller.
        ''' </summary>
        Public Shared ReadOnly Property PickupLocationRequired As String
            Get
                Return Text("PickupLocationRequired")
            End Get
        End Property

        ''' <summary>
        ''' This is the last key of the LoyaltyRewardShop section read here. A new text for this
        ''' section needs both a property here and an entry under that heading in each language
        ''' file.
        ''' </summary>
        Public Shared ReadOnly Property KioskBack As String
            Get
                Return Text("KioskBack")
            End Get
        End Property
    End Class

End Namespace
