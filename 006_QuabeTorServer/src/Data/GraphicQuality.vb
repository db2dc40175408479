Namespace Data

''' <summary>
''' Expresses graphic quality (image and pdf).
''' </summary>
''' <remarks></remarks>
Friend Enum GraphicQuality As Short

#Region "Values"

  ''' <summary>
  ''' No member is 0, so an unset field holds a value outside this list.
  ''' </summary>
  VeryLow = 50

  Low = 75

  Normal = 100

  High = 150

  VeryHigh = 200

  ''' <summary>
  ''' 400 does not fit in a Byte (maximum 255), so the Short backing is required.
  ''' </summary>
  UltraHigh = 400

#End Region

End Enum
End Namespace
