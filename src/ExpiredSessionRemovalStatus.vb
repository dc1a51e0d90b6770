''' <summary>
''' Lists three outcomes: nothing expired, the session expired, or the order expired.
''' </summary>
Public Enum ExpiredSessionRemovalStatus
    NoneExpired
    SessionExpired
    OrderExpired
End Enum
