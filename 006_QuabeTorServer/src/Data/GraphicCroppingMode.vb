Namespace Data
''' <summary>
''' DoNotCrop is 0, so cropping stays off unless a mode is set.
''' </summary>
Friend Enum GraphicCroppingMode As Byte

#Region "Values"

  ''' <summary>
  ''' Graphic will not be cropped.
  ''' </summary>
  ''' <remarks></remarks>
  DoNotCrop

  ''' <summary>
  ''' Graphic will be cropped in accordance to an unmodifiable top, left, width and height.
  ''' </summary>
  ''' <remarks></remarks>
  Custom

  ''' <summary>
  ''' Graphic will be cropped in accordance to border detection - top, left, width and height will be impliedly modified.
  ''' </summary>
  ''' <remarks></remarks>
  Automatic

#End Region

End Enum
End Namespace
