' Wraps a reference to one datasource field as an expression portion and renders it as bracketed
' code. The DatasourceFieldReference is either built from a datasource and field name or passed in
' ready-made.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class DatasourceFieldExpressionPortion : Inherits ExpressionPortion
#Region "Properties"
    <EntityProperty()> Friend Property DatasourceField As DatasourceFieldReference = Nothing
#End Region

#Region "Constructor"
    Friend Sub New()
      MyBase.New()
    End Sub

    Friend Sub New(ByVal pDatasource As Datasource, ByVal pFieldName As String)
      MyBase.New()

      Me.DatasourceField = New DatasourceFieldReference(pDatasource, pFieldName)
    End Sub

    Friend Sub New(ByVal pReference As DatasourceFieldReference)
      MyBase.New()

      Me.DatasourceField = pReference
    End Sub
#End Region
#Region "Methods"
    ''' <summary>
    ''' For datasource "Sales" and field "Region" this returns
    ''' [Datasource].[Sales].[Field].[Region]. DatasourceField must be set first, because the
    ''' parameterless constructor leaves it Nothing.
    ''' </summary>
    Friend Overrides Function ToCode() As String
      Return "[Datasource].[" + Me.DatasourceField.Datasource.Name + "].[Field].[" + Me.DatasourceField.FieldName + "]"
    End Function
#End Region
  End Class
End Namespace
