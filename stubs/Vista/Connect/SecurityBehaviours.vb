' Stand-in for the maker's Vista.Connect.SecurityBehaviours library (not available here): only the types and members this site uses.

Namespace Connect.SecurityBehaviours

    Public Interface IAllowAccessToCinemaServerNameBehaviour
    End Interface

    Public Interface IAllowTicketPriceOverrideBehaviour
    End Interface

    Public Interface ISecurityBehaviourAuthorizer
    End Interface

    Public Class AllowAccessToCinemaServerNameBehaviour
        Implements IAllowAccessToCinemaServerNameBehaviour
    End Class

    Public Class AllowTicketPriceOverrideBehaviour
        Implements IAllowTicketPriceOverrideBehaviour
    End Class

    Public Class SecurityBehaviourAuthorizer
        Implements ISecurityBehaviourAuthorizer
    End Class

End Namespace
