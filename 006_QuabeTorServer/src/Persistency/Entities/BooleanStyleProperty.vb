' Boolean-typed style property that supplies False as its default constant value.
Namespace Persistency.Entities
  Friend Class BooleanStyleProperty
    Inherits TypedStyleProperty(Of Boolean)

    Public Sub New()
    End Sub

    Protected Overrides Function GetDefaultConstant() As Object
      Return False
    End Function

  End Class

End Namespace
