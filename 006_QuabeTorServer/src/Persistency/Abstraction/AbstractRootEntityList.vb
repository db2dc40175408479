' Typed list specialising the generic entity list to root entities.
Namespace Persistency.Abstraction

  Friend Class AbstractRootEntityList
    Inherits AbstractEntityList(Of AbstractRootEntity)
    
    Public Sub New()
      MyBase.New()
    End Sub

  End Class

End Namespace
