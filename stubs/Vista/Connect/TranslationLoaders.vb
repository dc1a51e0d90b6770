' Stand-in for the maker's Vista.Connect.TranslationLoaders library (not available here): only the types and members this site uses.

Namespace Connect.TranslationLoaders

    Public Interface IEntityTranslationsLoader(Of T)
    End Interface

    Public Class AttributeTranslationsLoader
        Implements IEntityTranslationsLoader(Of Attribute)
    End Class

    Public Class ChildConcessionItemTranslationsLoader
        Implements IEntityTranslationsLoader(Of ChildConcessionItem)
    End Class

    Public Class ChildTicketTranslationsLoader
        Implements IEntityTranslationsLoader(Of ChildTicket)
    End Class

    Public Class CinemaTranslationsLoader
        Implements IEntityTranslationsLoader(Of Global.Vista.Connect.Cinema)
    End Class

    Public Class ConcessionItemTranslationsLoader
        Implements IEntityTranslationsLoader(Of ConcessionItem)
    End Class

    Public Class ConcessionTranslationsLoader
        Implements IEntityTranslationsLoader(Of Concession)
    End Class

    Public Class SessionTicketTypeTranslationsLoader
        Implements IEntityTranslationsLoader(Of SessionTicketType)
    End Class

    Public Class TicketTranslationsLoader
        Implements IEntityTranslationsLoader(Of Ticket)
    End Class

End Namespace
