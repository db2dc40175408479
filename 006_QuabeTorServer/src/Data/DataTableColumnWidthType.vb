Namespace Data
''' <summary>
''' The first three members match DataTableRowHeightType by name and number (0 to 2).
''' PercentageFromExpression, 3, has no row counterpart.
''' </summary>
Friend Enum DataTableColumnWidthType As Byte

#Region "Values"

  ''' <summary>
  ''' Column width will be set by the rendering part.
  ''' </summary>
  ''' <remarks></remarks>
  DoNotSet

  ''' <summary>
  ''' Column width will be automatically calculated depending on the width of its cells.
  ''' </summary>
  ''' <remarks></remarks>
  Automatic

  ''' <summary>
  ''' Column width value will be retrieved in pixeles from an expression.
  ''' </summary>
  ''' <remarks></remarks>
  PixelsFromExpression

  ''' <summary>
  ''' Column width value will be retrieved in percents from an expression.
  ''' </summary>
  ''' <remarks></remarks>
  PercentageFromExpression

#End Region

End Enum
End Namespace
