' Expression portion that names a variable of a datasource and renders it as bracketed code.
' Unlike the field portion, it stores the datasource and variable name directly, copying both out
' of a DatasourceVariableReference when built from one.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class DatasourceVariableExpressionPortion : Inherits ExpressionPortion
#Region "Properties"
    <EntityProperty()> Friend Property Datasource As Datasource = Nothing
    <EntityProperty()> Friend Property VariableName As String = String.Empty
#End Region

#Region "Constructor"
    Friend Sub New()
      MyBase.New()
    End Sub

    Friend Sub New(ByVal pDatasource As Datasource, ByVal pVariableName As String)
      MyBase.New()

      Me.Datasource = pDatasource
      Me.VariableName = pVariableName
    End Sub

    Friend Sub New(ByVal pReference As DatasourceVariableReference)
      MyBase.New()

      Me.Datasource = pReference.Datasource
      Me.VariableName = pReference.VariableName
    End Sub
#End Region
#Region "Methods"
    ''' <summary>
    ''' Datasource "Sales" with variable "Year" gives [Datasource].[Sales].[Variable].[Year].
    ''' Datasource must be set before this is called.
    ''' </summary>
    Friend Overrides Function ToCode() As String
      Return "[Datasource].[" + Me.Datasource.Name + "].[Variable].[" + Me.VariableName + "]"
    End Function
#End Region
  End Class
End Namespace
