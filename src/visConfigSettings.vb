Imports Ninject
Imports Vista.Connect.Repositories
Imports Vista.Connect.Services
Imports Vista.Web
Imports InternetTicketing.Domain.Services

''' <summary>
''' Shared accessors of two kinds: some resolve services from the Ninject kernel and read their
''' properties, and others read appSettings keys and fall back to a fixed default when the key is
''' missing or the read throws.
''' </summary>
Public Class visConfigSettings

    ''' <summary>
    ''' Resolves a new lookup from the kernel on each call; isPrimaryLang plays no part in which
    ''' service is returned.
    ''' </summary>
    Public Shared Function GetFormattingService(Optional isPrimaryLang As Boolean = True) As IFormattingService
        Return Vista.Web.DependencyModule.Kernel.Get(Of IFormattingService)()
    End Function

    Public Shared Function GetConfigurationRepository() As IConfigurationRepository
        Return Vista.Web.DependencyModule.Kernel.Get(Of IConfigurationRepository)()
    End Function

    Public Shared Function GetConfigurationService() As IConfigurationService
        Return Vista.Web.DependencyModule.Kernel.Get(Of IConfigurationService)()
    End Function

    Public Shared Function GetInternetTicketingConfigurationService() As IInternetTicketingConfigurationService
        Return Vista.Web.DependencyModule.Kernel.Get(Of IInternetTicketingConfigurationService)()
    End Function

    Public Shared Function GetLoyaltyCommunicationSettings() As Vista.Connect.Configuration.ILoyaltyCommunicationSettings
        Return Vista.Web.DependencyModule.Kernel.Get(Of Vista.Connect.Configuration.ILoyaltyCommunicationSettings)()
    End Function

    Public Shared Function GetConcessionSaleSettings() As Vista.Connect.Configuration.IConcessionSaleSettings
        Return Vista.Web.DependencyModule.Kernel.Get(Of Vista.Connect.Configuration.IConcessionSaleSettings)()
    End Function

    ''' <summary>
    ''' A missing key makes the AppSettings indexer return Nothing rather than throw, so the fixed
    ''' fallback applies only when the read itself throws.
    ''' </summary>
    Public Shared Function VistaClientID() As String

        Dim strRet As String
        Try
            strRet = System.Configuration.ConfigurationManager.AppSettings("ClientID")
        Catch
            strRet = "111.111.111.111"
        End Try

        Return strRet

    End Function


    ''' <summary>
    ''' Nz turns a missing key into "N", and only an exact, case-sensitive "Y" gives True, so "y" or
    ''' "Yes" count as False; the other Y/N flags below follow the same rule.
    ''' </summary>
    Public Shared Function IncludeCinOperatorSite() As Boolean

        Dim strRet As String
        Try
            strRet = visUtilities.Nz(System.Configuration.ConfigurationManager.AppSettings("includeCinOperatorSite"), "N")
        Catch
            strRet = "N"
        End Try

        If strRet = "Y" Then
            Return True
        Else
            Return False
        End If

    End Function


    Public Shared Function SiteDomain() As String

        Dim strRet As String
        Try
            strRet = visUtilities.Nz(System.Configuration.ConfigurationManager.AppSettings("SiteDomain"), "")
        Catch
            strRet = ""
        End Try

        ' The Nz default already covers a missing key, so this step only normalises the result to
        ' String.Empty.
        If String.IsNullOrEmpty(strRet) Then
            strRet = String.Empty
        End If

        Return strRet

    End Function


    Public Shared Function DualLanguageMode() As Boolean

        Dim strRet As String
        Try
            strRet = visUtilities.Nz(System.Configuration.ConfigurationManager.AppSettings("DualLanguageMode"), "N")
        Catch
            strRet = "N"
        End Try

        If strRet = "Y" Then
            Return True
        Else
            Return False
        End If

    End Function


    Public Shared Function CacheTextStrings() As Boolean

        Dim strRet As String
        Try
            strRet = visUtilities.Nz(System.Configuration.ConfigurationManager.AppSettings("CacheTextStrings"), "N")
        Catch
            strRet = "N"
        End Try

        If strRet = "Y" Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Unlike the other flags, a missing key or a read failure gives True here; any value other
    ''' than "Y" gives False.
    ''' </summary>
    Public Shared Function SendConfirmationEmailSetting() As Boolean

        Dim strRet As Boolean
        Try
            strRet = (visUtilities.Nz(System.Configuration.ConfigurationManager.AppSettings("SendConfirmationEmail"), "Y") = "Y")
        Catch
            strRet = True
        End Try

        Return strRet

    End Function


    <Obsolete("Use IT_OrderTimeLimit from Connect.Domain in VISTAIT")>
    Public Shared Function TimeLimit() As Integer
        ' Reads the setting from the Internet Ticketing configuration service on every call, with
        ' no appSettings fallback; any exception reaches the caller.
        Return GetInternetTicketingConfigurationService().OrderTimeLimitInSeconds
    End Function

    <Obsolete("Use VISTAIT setting through InternetTicketing.Domain")>
    Public Shared Function EnableManualSeatSelection() As Boolean
        Return GetInternetTicketingConfigurationService().EnableManualSeatSelection
    End Function

    <Obsolete("Use setting through InternetTicketing.Domain")>
    Public Shared Function ForceSeatSelection() As Boolean
        Return GetInternetTicketingConfigurationService().ForceSeatSelection
    End Function

    Public Shared Function EnableShoppingCart() As Boolean
        Return GetInternetTicketingConfigurationService().AllowMultiSessionOrders
    End Function

    <Obsolete("Use InternetTicketing.Domain")>
    Public Shared Function AllowConcessionSales() As Boolean
        Return GetConcessionSaleSettings().AllowConcessionSales
    End Function

    ''' <summary>
    ''' The key is read exactly as spelled here; CInt(Nothing) gives 0, so a missing key and a
    ''' non-numeric value both yield 0.
    ''' </summary>
    Friend Shared ReadOnly Property MaxPaymentAttempts As Integer
        Get

            Try
                Return CInt(System.Configuration.ConfigurationManager.AppSettings("MaxPaymentAttemps"))
            Catch
                Return 0
            End Try

        End Get
    End Property

    Friend Shared Function ParsePaymentField(configurationName As String) As String
        Try

            ' The value is uppercased first so that the CUSTNAME/CARDNAME test and the filter
            ' ignore case.
            Dim PaymentField As String = UCase(System.Configuration.ConfigurationManager.AppSettings(configurationName))

            ' When both names occur as substrings, exact CUSTNAME entries are dropped and empty
            ' entries removed; for example "custName;CardName" becomes "CARDNAME" and then
            ' ";CARDNAME;".
            If {"CUSTNAME", "CARDNAME"}.All(AddressOf PaymentField.Contains) Then
                PaymentField = String.Join(";", PaymentField.Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(v) v <> "CUSTNAME").ToArray())
            End If

            ' Wrapping the list in semicolons means every entry, the first and last included, has
            ' a semicolon on both sides.
            If Not PaymentField.StartsWith(";") Then PaymentField = ";" & PaymentField
            If Not PaymentField.EndsWith(";") Then PaymentField = PaymentField & ";"
            Return PaymentField

        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' The key is built from the payment method, so PaymentMethod "X" reads "PhoneAsCardNumber_X",
    ''' and each method is switched on separately.
    ''' </summary>
    Public Shared Function PhoneAsCardNumber(PaymentMethod As String) As Boolean

        Dim strRet As String
        Try
            strRet = visUtilities.Nz(System.Configuration.ConfigurationManager.AppSettings("PhoneAsCardNumber_" & PaymentMethod), "N")
        Catch
            strRet = "N"
        End Try

        If strRet = "Y" Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Shared Function BarcodeProviderDLL() As String

        Dim strRet As String
        Try
            strRet = visUtilities.Nz(System.Configuration.ConfigurationManager.AppSettings("BarcodeProviderDLL"), "")
        Catch
            strRet = ""
        End Try

        Return strRet

    End Function


    Public Shared Function SendSMSDuringPayment() As Boolean

        Dim strRet As String
        Try
            strRet = visUtilities.Nz(System.Configuration.ConfigurationManager.AppSettings("SendSMSDuringPayment"), "N")
        Catch
            strRet = "N"
        End Try

        If strRet = "Y" Then
            Return True
        Else
            Return False
        End If

    End Function


    Public Shared Function LoyaltyTimeout() As Integer

        Dim strRet As String
        Try
            ' Read from the system settings repository instead of appSettings; a failure, a
            ' missing value or a non-numeric value all end up as 1200 seconds.
            strRet = GetConfigurationRepository().GetSystemSetting(Of String)("LoyaltySessionTimeout")
        Catch
            strRet = "1200"
        End Try

        If IsNumeric(strRet) Then
            Return CInt(strRet)
        Else
            Return 1200 'Set to a default of 20 minutes
        End If

    End Function

    Public Shared Function LoyaltyTimeoutBuffer() As Integer

        Dim strRet As String
        Try
            ' The buffer defaults to 60 when the key is missing, the read fails or the value is
            ' not numeric.
            strRet = visUtilities.Nz(System.Configuration.ConfigurationManager.AppSettings("LoyaltyTimeoutBuffer"), "60")
        Catch
            strRet = "60"
        End Try

        If IsNumeric(strRet) Then
            Return CInt(strRet)
        Else
            Return 60
        End If

    End Function

    Public Shared Function LoyaltyActive() As Boolean
        Return GetConfigurationService().HasLoyaltyIntegration
    End Function

    Public Shared Function RestrictLoyaltyToDefaultClub() As Boolean

        Dim strRet As String
        Try
            strRet = visUtilities.Nz(System.Configuration.ConfigurationManager.AppSettings("RestrictLoyaltyToDefaultClub"), "N")
        Catch
            strRet = "N"
        End Try

        ' Returns the comparison directly, so as with the other flags only an exact "Y" gives
        ' True.
        Return (strRet = "Y")

    End Function

    Public Shared Function LoyaltyDefaultClubID() As String
        ' Has no fallback, so a repository failure reaches the caller, unlike LoyaltyTimeout.
        Return GetConfigurationRepository().GetSystemSetting(Of String)("LoyaltyDefaultClubID")
    End Function


    Public Shared Function LockEmailForMemberBookingReference() As Boolean

        Dim strRet As String
        Try
            strRet = visUtilities.Nz(System.Configuration.ConfigurationManager.AppSettings("LockEmailForMemberBookingReference"), "N")
        Catch
            strRet = "N"
        End Try

        If strRet = "Y" Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Shared Function WebsiteMembershipActive() As Boolean

        Dim strRet As String
        Try
            strRet = visUtilities.Nz(System.Configuration.ConfigurationManager.AppSettings("WebsiteMembershipActive"), "N")
        Catch ex As Exception
            strRet = "N"
        End Try

        If strRet = "Y" Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Shared Function EnableGiftStore() As Boolean
        Return GetConfigurationService().DisplayGiftStores
    End Function

    Friend Shared ReadOnly Property PrintDailyLogic As Boolean
        Get
            Try

                ' A missing key gives Nothing, which is not equal to "Y", so the result is False
                ' without reaching the Catch.
                Return (System.Configuration.ConfigurationManager.AppSettings("PrintDailyLogic") = "Y")

            Catch
                Return False
            End Try
        End Get
    End Property
End Class
