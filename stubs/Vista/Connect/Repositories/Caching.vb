' Stand-in for the maker's Vista.Connect.Repositories.Caching library (not available here): only the types and members this site uses.
Imports Vista.Connect.Repositories
Imports Vista.Web.Repository

Namespace Connect.Repositories.Caching

    Public Class CachingAttributeRepository
        Implements IAttributeRepository
    End Class

    Public Class CachingConcessionPromotionRepository
        Implements IConcessionPromotionRepository
    End Class

    ''' <summary>
    ''' Keeps each setting read from the inner repository until the expiration time has passed.
    ''' </summary>
    Public Class CachingConfigurationRepository
        Implements IConfigurationRepository

        Private ReadOnly _inner As IConfigurationRepository
        Private ReadOnly _expirationTime As TimeSpan

        Public Sub New(inner As IConfigurationRepository, expirationTime As TimeSpan)
            _inner = inner
            _expirationTime = expirationTime
        End Sub

        Public Function GetSystemSetting(Of T)(settingName As String) As T Implements IConfigurationRepository.GetSystemSetting
            Dim key = "setting:" & GetType(T).FullName & ":" & settingName
            Dim cached = HttpRuntime.Cache.Get(key)
            If cached IsNot Nothing Then Return DirectCast(cached, CachedValue(Of T)).Value
            Dim value = _inner.GetSystemSetting(Of T)(settingName)
            HttpRuntime.Cache.Insert(key, New CachedValue(Of T) With {.Value = value}, Nothing, Date.Now.Add(_expirationTime), Global.System.Web.Caching.Cache.NoSlidingExpiration)
            Return value
        End Function

        Private Class CachedValue(Of TValue)
            Public Property Value As TValue
        End Class
    End Class

    Public Class CachingFilmPersonLinkRepository
        Implements IFilmPersonLinkRepository
    End Class

    Public Class CachingGetAllRepository(Of T)
        Implements IGetAllRepository(Of T)
    End Class

    Public Class CachingReadOnlyRepository(Of T)
        Implements IReadOnlyRepository(Of T)

        ''' <summary>The data languages are not read by the ticketing pages.</summary>
        Public Function GetById(id As String) As T Implements IReadOnlyRepository(Of T).GetById
            Throw New NotSupportedException("Language entities are not served here.")
        End Function
    End Class

    Public Class CachingScheduledFilmSessionTimeRangeRepository
        Implements IScheduledFilmSessionTimeRangeRepository
    End Class

    Public Class CachingSessionAttributeLinkRepository
        Implements ISessionAttributeLinkRepository
    End Class

    Public Class CachingSingleRepository(Of T)
        Implements IGetSingleRepository(Of T)
    End Class

    Public Class CachingTicketRepository
        Implements ITicketRepository
    End Class

End Namespace
