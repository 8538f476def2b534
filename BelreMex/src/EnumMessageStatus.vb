''' <summary>
''' Message status values, each a separate bit, so they can be OR-combined.
''' </summary>
Public Enum EnumMessageStatus
    common = &H1
    alarm = &H2
    hasError = &H4
    success = &H8
    fail = &H10
End Enum
