' Stand-in for the maker's Vista.Connect.TranslationLoaders.Order library (not available here): only the types and members this site uses.
Imports Vista.Connect.TranslationLoaders

Namespace Connect.TranslationLoaders.Order

    Public Class OrderTranslationsLoader
        Implements IEntityTranslationsLoader(Of Global.Vista.Connect.Order)
    End Class

End Namespace
