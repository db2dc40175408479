' Typed list specialising the generic entity list to component entities.
Namespace Persistency.Abstraction

  Friend Class AbstractComponentEntityList
    Inherits AbstractEntityList(Of AbstractComponentEntity)
    
    Public Sub New()
      MyBase.New()
    End Sub

  End Class

End Namespace
