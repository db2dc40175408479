Namespace Data
Friend Enum LineType As Byte

  ''' <summary>
  ''' None is 0, so a line type left unset means no line.
  ''' </summary>
  None

  ''' <summary>
  ''' single solid line
  ''' </summary>
  ''' <remarks></remarks>
  SingleSolid

  ''' <summary>
  ''' single dotted line
  ''' </summary>
  ''' <remarks></remarks>
  SingleDotted

  ''' <summary>
  ''' single dashed line
  ''' </summary>
  ''' <remarks></remarks>
  SingleDashed

  ''' <summary>
  ''' double solid line
  ''' </summary>
  ''' <remarks></remarks>
  DoubleSolid

End Enum
End Namespace
