Option Strict On
Option Explicit On


Namespace Controls
''' <summary>
'''SessionOverview control.
'''</summary>
'''<remarks>
'''Auto-generated class.
'''</remarks>
Partial Public Class SessionOverview
End Class
End Namespace
