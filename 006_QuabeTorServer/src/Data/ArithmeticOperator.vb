Namespace Data
''' <summary>
''' Maps +, -, * and / in that order, valued 0 through 3.
''' </summary>
Friend Enum ArithmeticOperator As Byte

#Region "Values"

  ''' <summary>
  ''' +
  ''' </summary>
  ''' <remarks></remarks>
  Plus

  ''' <summary>
  ''' -
  ''' </summary>
  ''' <remarks></remarks>
  Minus

  ''' <summary>
  ''' *
  ''' </summary>
  ''' <remarks></remarks>
  Multiply

  ''' <summary>
  ''' /
  ''' </summary>
  ''' <remarks></remarks>
  DivideBy

#End Region

End Enum
End Namespace
