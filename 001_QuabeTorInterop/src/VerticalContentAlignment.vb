''' <summary>
''' Byte-backed vertical alignment of content: top, middle or bottom.
''' </summary>
Public Enum VerticalContentAlignment As Byte
    Top
    Middle
    Bottom
End Enum
