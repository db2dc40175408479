Namespace Ui
''' <summary>
''' Left 0, Center 1 and Right 2 match HorizontalTextAlignment, which adds Justified as 3.
''' </summary>
Friend Enum ControlHorizontalAlignment As Byte

#Region "Values"

  ''' <summary>
  ''' Left aligned.
  ''' </summary>
  ''' <remarks></remarks>
  Left

  ''' <summary>
  ''' Center aligned.
  ''' </summary>
  ''' <remarks></remarks>
  Center

  ''' <summary>
  ''' Right aligned.
  ''' </summary>
  ''' <remarks></remarks>
  Right

#End Region

End Enum
End Namespace
