' Supplies loyalty helpers: an activation code, and loyalty reference data that is loaded through
' the current session's order and shared application-wide in the ASP.NET runtime cache.
' GetReferenceData reloads only when forced or when the cache is empty.
Imports System.Configuration
Imports System.Web
Imports System.Web.Caching
Imports Ninject
Imports Vista.Connect.Configuration
Imports Vista.Connect.WebClient
Imports Vista.Loyalty.Interpreter
Imports Vista.Web

Module visLoyaltyUtility

    Public Function GetLoyaltyActivationCode() As String
        Return visUtilities.GenerateActivationCode(15)
    End Function

    ''' <summary>
    ''' Fills only blank IDs and keeps existing ones; a missing ClientID app setting becomes an
    ''' empty string.
    ''' </summary>
    Private Sub InitLtyDefaultCinema(order As Order)

        Dim settings As ILoyaltyCommunicationSettings = DependencyModule.Kernel.Get(Of ILoyaltyCommunicationSettings)()

        If order.CinemaID = "" Then order.CinemaID = settings.LoyaltyDefaultCinemaId
        If order.ClientID = "" Then order.ClientID = visUtilities.Nz(ConfigurationManager.AppSettings("ClientID"), "")

    End Sub

    Friend Function GetReferenceData(Optional ByVal forceRefresh As Boolean = False) As LoyaltyReferenceData

        Dim sessionId As String = visUtilities.GetUserSessionID(HttpContext.Current)
        Dim settings As ILoyaltyCommunicationSettings = DependencyModule.Kernel.Get(Of ILoyaltyCommunicationSettings)()

        ' The key is application-wide, so every session shares one cached copy.
        Dim data As LoyaltyReferenceData = TryCast(System.Web.HttpRuntime.Cache.Get("loyalty-base-data"), LoyaltyReferenceData)

        If Not forceRefresh AndAlso data IsNot Nothing Then
            Return data
        End If

        Dim errorMessage As String = Nothing
        Dim o As Order = visUtilities.GetOrder(sessionId, errorMessage)
        InitLtyDefaultCinema(o)

        Dim errorCode As Integer
        Dim fallbackToSite As Boolean = settings.LoyaltyViaSalesServer
        Dim localMode As String = settings.LoyaltyLocalSettings
        data = o.LoadLoyaltyMemberReferenceData(errorCode, fallbackToSite, localMode, errorMessage, Nothing)

        ' A Nothing result is not cached, so the next call tries the load again; cached data
        ' expires one day after insertion, however often it is read.
        If data IsNot Nothing Then System.Web.HttpRuntime.Cache.Insert(
            "loyalty-base-data",
            data,
            Nothing,
            DateTime.UtcNow.AddDays(1),
            System.Web.Caching.Cache.NoSlidingExpiration)

        Return data

    End Function

End Module
