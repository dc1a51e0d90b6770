' Exposes display values for one film session to the control's markup: film title, showtime,
' screen name and cinema name, each translated for the primary or alternate language according to
' IsPrimaryLanguage, plus an identifier for the film. ScheduledFilm, Session and Cinema must be
' set before the markup reads these properties, because each getter dereferences them directly.
Option Explicit On
Option Strict On

Imports System
Imports System.Web
Imports Vista.Connect
Imports Vista.Connect.Extensions
Imports Vista.Connect.Services

Namespace Controls
Partial Public Class SessionOverview
    Inherits System.Web.UI.UserControl

#Region "Properties"
    Public Property ScheduledFilm As ScheduledFilm
    Public Property Session As Session
    Public Property Cinema As Cinema
    Public Property IsPrimaryLanguage As Boolean = True
    Public Property Formatter As IFormattingService

#End Region

#Region "Methods"

    Protected ReadOnly Property MovieTitle As String
        Get
            Return ScheduledFilm.GetDisplayTitle().GetTranslation(IsPrimaryLanguage)
        End Get
    End Property

    Protected ReadOnly Property SessionTime As DateTime
        Get
            Return Session.Showtime
        End Get
    End Property

    Protected ReadOnly Property ScreenName As String
        Get
            Return Session.GetDisplayScreenName().GetTranslation(IsPrimaryLanguage)
        End Get
    End Property

    Protected ReadOnly Property CinemaName As String
        Get
            Return Cinema.GetDisplayName().GetTranslation(IsPrimaryLanguage)
        End Get
    End Property

    ''' <summary>
    ''' Picks the first non-blank value of FilmHOPK, FilmHOCode or ScheduledFilmId and prefixes it
    ''' with h-, f- or m- to show which one was used. The value is URL-encoded twice, so a code "A
    ''' B" becomes "A+B" and then "h-A%2bB".
    ''' </summary>
    Protected ReadOnly Property MovieIdentifier As String
        Get
            If Not String.IsNullOrWhiteSpace(ScheduledFilm.FilmHOPK) Then
                Return "h-" + HttpUtility.UrlEncode(HttpUtility.UrlEncode(ScheduledFilm.FilmHOPK))
            ElseIf Not String.IsNullOrWhiteSpace(ScheduledFilm.FilmHOCode) Then
                Return "f-" + HttpUtility.UrlEncode(HttpUtility.UrlEncode(ScheduledFilm.FilmHOCode))
            Else
                Return "m-" + HttpUtility.UrlEncode(HttpUtility.UrlEncode(ScheduledFilm.ScheduledFilmId))
            End If
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    End Sub
#End Region
End Class
End Namespace
