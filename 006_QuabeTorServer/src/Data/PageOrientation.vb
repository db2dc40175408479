Namespace Data
''' <summary>
''' Portrait is 0 and the default, and Landscape is 1.
''' </summary>
Friend Enum PageOrientation As Byte

#Region "Values"

  ''' <summary>
  ''' 2 - 1
  ''' </summary>
  ''' <remarks></remarks>
  Portrait

  ''' <summary>
  ''' 1 - 2
  ''' </summary>
  ''' <remarks></remarks>
  Landscape

#End Region

End Enum
End Namespace
