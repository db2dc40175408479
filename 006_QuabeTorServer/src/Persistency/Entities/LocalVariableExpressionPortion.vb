' Represents a reference to a named local variable inside an expression and renders it as the code
' text "[LocalVariable].[name]".
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class LocalVariableExpressionPortion
    Inherits ExpressionPortion

    <EntityProperty()>
    Friend Property LocalVariableName As String = String.Empty

    Friend Sub New()
      MyBase.New()
    End Sub

    Friend Sub New(ByVal pLocalVariableName As String)
      MyBase.New()
      Me.LocalVariableName = pLocalVariableName
    End Sub

    Friend Overrides Function ToCode() As String
      ' The name is inserted as it is, so "Total" yields "[LocalVariable].[Total]"; brackets
      ' inside the name are not escaped.
      Return "[LocalVariable].[" & Me.LocalVariableName & "]"
    End Function

  End Class

End Namespace
