Option Strict On
Option Explicit On


Namespace Controls
''' <summary>
'''AssignGiftDialog control.
'''</summary>
'''<remarks>
'''Auto-generated class.
'''</remarks>
Partial Public Class AssignGiftDialog
End Class
End Namespace
