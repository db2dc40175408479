''' <summary>
''' Byte-backed horizontal alignment of content: left, centered, right or justified.
''' </summary>
Public Enum HorizontalContentAlignment As Byte
    Left
    Centered
    Right
    Justified
End Enum
