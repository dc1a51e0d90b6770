' Stand-in for the maker's Vista.Connect.Loyalty.Preferences library (not available here): only the types and members this site uses.

Namespace Connect.Loyalty.Preferences

    Public Class Genre
    End Class

    Public Class Preference
    End Class

    Public Class PreferenceType
    End Class

End Namespace
