Namespace Ui
''' <summary>
''' None is 0 and the default. Per ComponentLengthType, Automatic lengths are calculated only when
''' the parent uses None.
''' </summary>
Friend Enum ControlStackDirection As Byte

#Region "Values"

  ''' <summary>
  ''' Child controls will be stacked in the top-left corner.
  ''' </summary>
  ''' <remarks></remarks>
  None

  ''' <summary>
  ''' Child controls will be stacked from left to right.
  ''' </summary>
  ''' <remarks></remarks>
  Horizontal

  ''' <summary>
  ''' Child controls will be stacked from top to bottom.
  ''' </summary>
  ''' <remarks></remarks>
  Vertical

#End Region

End Enum
End Namespace
