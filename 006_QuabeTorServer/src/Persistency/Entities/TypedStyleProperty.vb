' Generic style property storing a persisted Constant of type T. Each subclass supplies the
' initial and reset value through GetDefaultConstant.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend MustInherit Class TypedStyleProperty(Of T)
    Inherits StyleProperty

    <EntityProperty>
    Friend Property Constant() As T

    Protected Sub New()
      ' The overridable default is requested from the base constructor. The subclass override runs
      ' before the subclass's own constructor body.
      Me.Constant = GetDefaultConstant()
    End Sub

    Protected Overrides Function GetConstantAsObject() As Object
      Return (Me.Constant)
    End Function

    Protected Overrides Sub SetConstantAsObject(pValue As Object)
      Me.Constant = pValue
    End Sub

    Protected Overrides Sub SetDefaultConstant()
      Me.Constant = GetDefaultConstant()
    End Sub

  End Class
End Namespace
