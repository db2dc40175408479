''' <summary>
''' A named global variable whose value is an expression, unset by default.
''' </summary>
Public Class GlobalVariableStructure
  Inherits RootEntityStructure

  <InteropStructureProperty(False)> Public Property Name As String = String.Empty
  <InteropStructureProperty(False)> Public Property Value As ExpressionStructure = Nothing

End Class
