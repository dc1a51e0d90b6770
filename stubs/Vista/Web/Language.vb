' Stand-in for the maker's Vista.Web.Language library (not available here): only the types and members this site uses.
Imports Vista.Connect.Configuration

Namespace Web.Language

    ''' <summary>
    ''' Serves the site's texts in the current request's language. Texts are read from the INI files
    ''' beside the site: UserLang.txt (UserLangAlt.txt for the alternate language) and, for what those
    ''' lack, SystemLang.txt.
    ''' </summary>
    Public Class LanguageManager
        Private Const AltLangKey As String = "LanguageManager.UseAltLang"
        Private Shared _settings As ILanguageSettings
        Private Shared _useAltLang As Boolean

        Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

        Public Shared Sub Initialize(settings As ILanguageSettings)
            _settings = settings
        End Sub

        Public Shared ReadOnly Property Settings As ILanguageSettings
            Get
                Return _settings
            End Get
        End Property

        ''' <summary>
        ''' Kept per request when there is one, so concurrent users keep their own language.
        ''' </summary>
        Public Shared Property UseAltLang As Boolean
            Get
                If HttpContext.Current IsNot Nothing Then Return CBool(If(HttpContext.Current.Items(AltLangKey), False))
                Return _useAltLang
            End Get
            Set(value As Boolean)
                If HttpContext.Current IsNot Nothing Then HttpContext.Current.Items(AltLangKey) = value Else _useAltLang = value
            End Set
        End Property

        Public Shared Function GetText(section As String, key As String, Optional defaultText As String = "") As String
            Dim folder = AppDomain.CurrentDomain.BaseDirectory
            Dim text = ReadIni(section, key, Path.Combine(folder, If(UseAltLang, "UserLangAlt.txt", "UserLang.txt")))
            If text = "" Then text = ReadIni(section, key, Path.Combine(folder, "SystemLang.txt"))
            If text = "" Then Return defaultText
            Return text.Replace("\n", vbCrLf)
        End Function

        Private Shared Function ReadIni(section As String, key As String, file As String) As String
            Dim buffer = Space(8000)
            Dim length = GetPrivateProfileString(section, key, "", buffer, buffer.Length, file)
            If length = 0 Then Return ""
            Dim nul = buffer.IndexOf(ChrW(0))
            Return If(nul >= 0, buffer.Substring(0, nul), buffer).Trim()
        End Function
    End Class

    Public Module EntityExtensions
        ''' <summary>
        ''' The alternate-language value when asked for and not blank, else the primary one.
        ''' </summary>
        <Runtime.CompilerServices.Extension>
        Public Function GetPropertyInCorrectLang(Of T)(entity As T, useAlternateLanguage As Boolean, primary As Func(Of T, String), alternate As Func(Of T, String)) As String
            Dim alternateValue = If(useAlternateLanguage, alternate(entity), Nothing)
            Return If(String.IsNullOrEmpty(alternateValue), primary(entity), alternateValue)
        End Function
    End Module

End Namespace
