' Stand-in for the maker's Vista.Connect.Email library (not available here): only the types and members this site uses.

Namespace Connect.Email

    Public Interface IOrderEmailService
    End Interface

    Public Class OrderEmailService
        Implements IOrderEmailService
    End Class

End Namespace
