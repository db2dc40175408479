''' <summary>
''' An abstract base for expression sources, adding no members to EntityStructure.
''' </summary>
Public MustInherit Class ExpressionSourceStructure
  Inherits EntityStructure

End Class
