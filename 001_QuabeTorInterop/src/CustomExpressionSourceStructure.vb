''' <summary>
''' An expression source whose expressions are listed explicitly in a read-only collection.
''' </summary>
Public Class CustomExpressionSourceStructure
  Inherits ExpressionSourceStructure

  <InteropStructureProperty(False)>
  Public ReadOnly Property Expressions As New InteropStructureCollection(Of ExpressionStructure)

End Class
