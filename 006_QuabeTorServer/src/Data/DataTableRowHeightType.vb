Namespace Data
''' <summary>
''' Integer-backed while the column width enum is Byte. Values 0 to 2 still line up with it, and
''' there is no percentage member.
''' </summary>
Friend Enum DataTableRowHeightType

#Region "Values"

  ''' <summary>
  ''' Row height will be set by the rendering part.
  ''' </summary>
  ''' <remarks></remarks>
  DoNotSet

  ''' <summary>
  ''' Row height will be automatically calculated depending on the height of its cells.
  ''' </summary>
  ''' <remarks></remarks>
  Automatic

  ''' <summary>
  ''' Row height value will be retrieved in pixeles from an expression.
  ''' </summary>
  ''' <remarks></remarks>
  PixelsFromExpression

#End Region

End Enum
End Namespace
