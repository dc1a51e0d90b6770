' Stand-in for the maker's Vista.Loyalty.Interpreter library (not available here): only the types and members this site uses.

Namespace Loyalty.Interpreter

    Public Class LoyaltyReferenceData
    End Class

End Namespace
