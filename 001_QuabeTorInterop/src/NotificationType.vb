''' <summary>
''' Byte-backed notification kinds; the Exception member is written in brackets so that its name is
''' escaped as an identifier.
''' </summary>
Public Enum NotificationType As Byte
    Question
    Information
    Warning
    [Exception]
End Enum
