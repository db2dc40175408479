' A style property holding a 16-bit integer constant that defaults to zero.
Namespace Persistency.Entities
  Friend Class Int16StyleProperty
    Inherits TypedStyleProperty(Of Int16)

    Protected Overrides Function GetDefaultConstant() As Object
      Return CShort(0)
    End Function

  End Class
End Namespace
