Namespace Persistency.Abstraction
  
  ''' <summary>
  ''' Abstract base class for all component entities.
  ''' </summary>
  Friend Class AbstractComponentEntity
    Inherits AbstractEntity

    ''' <summary>
    ''' Passes the type name through unchanged to the base entity.
    ''' </summary>
    Friend Sub New(pEntityTypeName As String)
      MyBase.New(pEntityTypeName)
    End Sub

  End Class

End Namespace
