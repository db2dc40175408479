''' <summary>
''' Byte-backed page orientation of a document: portrait or landscape.
''' </summary>
Public Enum PageOrientation As Byte
    Portrait
    Landscape
End Enum
