' Holds a named variable value and turns it into a SetDatasourceVariableAction for a given
' datasource.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class VariableValue
    Inherits ComponentEntity

    Public Sub New()
      VariableName = String.Empty
      Value = String.Empty
    End Sub

#Region "Properties"

    <EntityProperty()>
    Friend Property VariableName As String

    <EntityProperty()>
    Friend Property Value As String

#End Region

#Region "Preparation"

    Friend Function GetPreparationAction(pDatasource As Datasource) As SetDatasourceVariableAction
      Dim setDatasourceVariableAction As New SetDatasourceVariableAction
      With setDatasourceVariableAction
        .DatasourceVariable = New DatasourceVariableReference(pDatasource, VariableName)
        ' Leading whitespace is ignored for this test, so both =A+1 and the same text with leading
        ' spaces go to the datasource as an expression, passed untrimmed, while A+1 is set as a
        ' constant string.
        If Value.TrimStart.StartsWith("=") Then
          .Value = Expression.FromPortions(New ExpressionPortion() {New DatasourceExpressionResultExpressionPortion(pDatasource, Value)})
        Else
          .Value = Expression.FromConstant(Value)
        End If
      End With
      Return setDatasourceVariableAction
    End Function

#End Region

  End Class
End Namespace
