' Expression fragment that refers to a task parameter by name and renders that reference as
' bracketed code text.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class TaskParameterExpressionPortion
    Inherits ExpressionPortion

#Region "Properties"

#Region "ParameterName"
    <EntityProperty>
    Friend Property ParameterName As String = String.Empty
#End Region

#End Region

    Friend Sub New()

    End Sub

    Friend Sub New(pParameterName As String)
      ParameterName = pParameterName
    End Sub

    Friend Overrides Function ToCode() As String
      ' The name is inserted as given; for example, "Year" becomes [TaskParameter].[Year].
      Return "[TaskParameter].[" & ParameterName & "]"
    End Function

  End Class
End Namespace
