Namespace Data
''' <summary>
''' Left is 0 and the default. The numbers match Ui.HorizontalTextAlignment, Left 0 to Justified 3,
''' though the middle member is named Centered here and Center there.
''' </summary>
Friend Enum HorizontalContentAlignment As Byte

#Region "Values"

  ''' <summary>
  ''' Left aligned content.
  ''' </summary>
  ''' <remarks></remarks>
  Left

  ''' <summary>
  ''' Center aligned content.
  ''' </summary>
  ''' <remarks></remarks>
  Centered

  ''' <summary>
  ''' Right aligned content.
  ''' </summary>
  ''' <remarks></remarks>
  Right

  ''' <summary>
  ''' Justified content. In case of a single row text, when content is exceeding the given bounds, the text wont be conserved within the given bounds.
  ''' </summary>
  ''' <remarks></remarks>
  Justified

#End Region

End Enum
End Namespace
