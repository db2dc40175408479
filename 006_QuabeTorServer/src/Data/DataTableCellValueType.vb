Namespace Data
''' <summary>
''' Raw is 0, so a cell whose value type was never set is read as a plain value, not as HTML, link,
''' image or graphic.
''' </summary>
Friend Enum DataTableCellValueType As Byte

#Region "Values"

  ''' <summary>
  ''' String, number, boolean, datetime or timespan.
  ''' </summary>
  ''' <remarks></remarks>
  Raw

  ''' <summary>
  ''' Cell value is HTML code.
  ''' </summary>
  ''' <remarks></remarks>
  Html

  ''' <summary>
  ''' Cell value is a hyperlink.
  ''' </summary>
  ''' <remarks></remarks>
  Hyperlink

  ''' <summary>
  ''' Cell value is an image.
  ''' </summary>
  ''' <remarks></remarks>
  Image

  ''' <summary>
  ''' Cell value is a graphic - automatically rendered by using an expression.
  ''' </summary>
  ''' <remarks></remarks>
  Graphic

#End Region

End Enum
End Namespace
