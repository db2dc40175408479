''' <summary>
''' Byte-backed sort direction; None has the value 0, so it is the default value.
''' </summary>
Public Enum SortOrder As Byte
    None
    Ascending
    Descending
End Enum
