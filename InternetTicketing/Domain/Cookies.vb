Imports Vista.Connect.Services

Namespace Domain.Cookies

    ''' <summary>
    ''' The visitor's language: visLang=2 in the query string, or remembered in the visLang cookie,
    ''' selects the alternate language, but only when the site runs in DualLanguageMode.
    ''' </summary>
    Public Class UserLanguageCookie
        Implements IUserLanguageService

        Private Const CookieName As String = "visLang"
        Private ReadOnly _httpContext As HttpContextBase
        Private ReadOnly _configurationService As IConfigurationService

        Public Sub New(httpContext As HttpContextBase, configurationService As IConfigurationService)
            _httpContext = httpContext
            _configurationService = configurationService
        End Sub

        Public Function IsPrimaryLang() As Boolean Implements IUserLanguageService.IsPrimaryLang
            Return Not IsAltLang()
        End Function

        ''' <summary>The visitor's language as a tag: the data language of language 1 or 2.</summary>
        Public Function GetUserLanguageContext() As UserLanguageContext Implements IUserLanguageService.GetUserLanguageContext
            Return New UserLanguageContext With {.UserLanguageTag = If(IsAltLang(), _configurationService.AlternateDataLanguage, _configurationService.PrimaryDataLanguage)}
        End Function

        Public Function IsAltLang() As Boolean Implements IUserLanguageService.IsAltLang
            If ConfigurationManager.AppSettings("DualLanguageMode") <> "Y" Then Return False
            Dim language = _httpContext.Request.QueryString(CookieName)
            If language = "1" OrElse language = "2" Then
                _httpContext.Response.Cookies.Set(New HttpCookie(CookieName, language))
            Else
                Dim cookie = _httpContext.Request.Cookies(CookieName)
                language = If(cookie Is Nothing, "1", cookie.Value)
            End If
            Return language = "2"
        End Function
    End Class

    ''' <summary>
    ''' The user session id, which keys the visitor's order, kept in the visSessionID cookie.
    ''' </summary>
    Public Class UserSessionCookie
        Implements IUserSessionService

        Public Const CookieName As String = "visSessionID"
        Private ReadOnly _httpContext As HttpContextBase

        Public Sub New(httpContext As HttpContextBase)
            _httpContext = httpContext
        End Sub

        ''' <summary>
        ''' A visitor without an id is given a new one.
        ''' </summary>
        Public Function GetUserSessionId() As String Implements IUserSessionService.GetUserSessionId
            Dim cookie = _httpContext.Request.Cookies(CookieName)
            If cookie Is Nothing OrElse cookie.Value = "" Then
                SetUserSessionId(Nothing)
                cookie = _httpContext.Request.Cookies(CookieName)
            End If
            Return cookie.Value
        End Function

        Public Sub ResetUserSession() Implements IUserSessionService.ResetUserSession
            SetUserSessionId(Nothing)
        End Sub

        ''' <summary>
        ''' Nothing starts a new user session with a fresh id. The request sees the new id at once.
        ''' </summary>
        Public Sub SetUserSessionId(userSessionId As String) Implements IUserSessionService.SetUserSessionId
            If userSessionId Is Nothing Then userSessionId = Guid.NewGuid().ToString("N")
            _httpContext.Response.Cookies.Set(New HttpCookie(CookieName, userSessionId))
            _httpContext.Request.Cookies.Set(New HttpCookie(CookieName, userSessionId))
        End Sub
    End Class

End Namespace
