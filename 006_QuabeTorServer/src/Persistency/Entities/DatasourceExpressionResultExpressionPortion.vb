Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class DatasourceExpressionResultExpressionPortion
    Inherits ExpressionPortion

    #Region "Constructors"

    Friend Sub New()
      ' Initialize properties that otherwise would be null or have environment-specific default values.
      Me.Datasource = Nothing
      Me.Code = String.Empty
    End Sub

    Friend Sub New(pDatasource As Datasource, pCode As String)
      ' Initialize properties that otherwise would be null or have environment-specific default values.
      Me.Datasource = Nothing
      Me.Code = String.Empty

      Me.Datasource = pDatasource
      Me.Code = pCode
    End Sub

    #End Region

    #Region "Properties"

    <EntityProperty()>
    Friend Property Datasource As Datasource

    <EntityProperty()>
    Friend Property Code As String

    #End Region

    Friend Overrides Function ToCode() As String
      ' Requires Datasource to be set, which the parameterless constructor leaves as Nothing.
      ' Example: datasource "Sales" with code "Total" gives
      ' [Datasource].[Sales].[Expression].[Total].
      Return "[Datasource].[" & Me.Datasource.Name & "].[Expression].[" & Me.Code & "]"
    End Function
  End Class
End Namespace
