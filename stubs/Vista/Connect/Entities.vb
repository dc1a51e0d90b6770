' Stand-in for the maker's Vista.Connect library (not available here): only the types and members this site uses.

Namespace Connect

    Public Class Attribute
    End Class

    Public Class ChildTicket
    End Class

    Public Class ChildConcessionItem
    End Class

    Public Class Setting
    End Class

    ''' <summary>What the sales server prints for a booking, as text (sections split by "^", fields "key=value" split by "~").</summary>
    Public Class PrintStream
        Public Property Text As String
    End Class

    Public Class Client
    End Class

    Public Class Film
        Public Property TwitterTag As String
    End Class

    Public Class FilmGenre
    End Class

    Public Class FilmPersonLink
    End Class

    Public Class Person
    End Class

    Public Class ScheduledFilmSalesProfileLink
    End Class

    Public Class SalesProfile
    End Class

    Public Class AdvanceBooking
    End Class

    ''' <summary>A group of cinemas that the site can be shown for.</summary>
    Public Class SiteGroup
        Public Property ID As String
        Public Property Name As String
    End Class

    Public Class SiteGroupCinemaLink
        Public Property SiteGroupId As String
        Public Property CinemaId As String
    End Class

    Public Class CinemaEvent
    End Class

    Public Class SessionAttributeLink
    End Class

    Public Class SessionAreaCategory
    End Class

    ''' <summary>A data language: the name of its text files, and its IETF language tag.</summary>
    Public Class Language
        Public Property FileName As String
        Public Property IETFTag As String
    End Class

    ''' <summary>
    ''' A text in the primary and the alternate data language.
    ''' </summary>
    Public Class Translation
        Public Property Primary As String
        Public Property Alternate As String

        ''' <summary>
        ''' The alternate text falls back to the primary one when it is blank.
        ''' </summary>
        Public Function GetTranslation(isPrimaryLanguage As Boolean) As String
            Return If(isPrimaryLanguage OrElse String.IsNullOrEmpty(Alternate), Primary, Alternate)
        End Function
    End Class

End Namespace
