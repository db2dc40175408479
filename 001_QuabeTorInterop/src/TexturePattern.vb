''' <summary>
''' Byte-backed fill textures: none, solid, diagonal upward or downward stripes, vertical stripes,
''' or horizontal stripes.
''' </summary>
Public Enum TexturePattern As Byte
    None
    Solid
    DiagonalUpwardStripes
    DiagonalDownwardStripes
    VerticalStripes
    HorizontalStripes
End Enum
