' Stand-in for the maker's Vista.Cdn.Client library (not available here): only the types and members this site uses.

Namespace Cdn.Client

    ''' <summary>The kinds of pictures the content delivery network holds.</summary>
    Public Enum CdnMediaType
        Manuals
    End Enum

End Namespace
