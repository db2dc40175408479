' A style property holding a string constant that defaults to empty.
Namespace Persistency.Entities
  Friend Class StringStyleProperty
    Inherits TypedStyleProperty(Of String)

    Protected Overrides Function GetDefaultConstant() As Object
      Return String.Empty
    End Function

  End Class
End Namespace
