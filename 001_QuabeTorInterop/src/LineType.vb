''' <summary>
''' Byte-backed line styles: none, single solid, single dotted, single dashed, or double solid.
''' </summary>
Public Enum LineType As Byte
    None
    SingleSolid
    SingleDotted
    SingleDashed
    DoubleSolid
End Enum
