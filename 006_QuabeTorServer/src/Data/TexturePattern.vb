Namespace Data
Friend Enum TexturePattern As Byte

#Region "Values"

  ''' <summary>
  ''' None is 0 and comes before Solid, so an unset pattern means no fill and Solid is 1.
  ''' </summary>
  None

  ''' <summary>
  ''' A pattern composed of a solid background fill.
  ''' </summary>
  ''' <remarks></remarks>
  Solid

  ''' <summary>
  ''' A pattern composed of diagonal upward stripes.
  ''' </summary>
  ''' <remarks></remarks>
  DiagonalUpwardStripes

  ''' <summary>
  ''' A pattern composed of diagonal downward stripes.
  ''' </summary>
  ''' <remarks></remarks>
  DiagonalDownwardStripes

  ''' <summary>
  ''' A pattern composed of vertical stripes.
  ''' </summary>
  ''' <remarks></remarks>
  VerticalStripes

  ''' <summary>
  ''' A pattern composed of horizontal stripes.
  ''' </summary>
  ''' <remarks></remarks>
  HorizontalStripes

#End Region

End Enum
End Namespace
