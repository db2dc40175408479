' Makes a SQL datasource backed by MySQL: it adds SQL query support to the inherited features and
' creates connectors from its connection configuration.
Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Connectors.Sql
Imports QuabeTor.Server.Connectors.Sql.MySql
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class MySqlDatabaseDatasource : Inherits SqlDatasource
    'constructor
    Public Sub New()
      ConnectionConfiguration = Nothing
    End Sub
    'properties
    '$ConnectionConfiguration
    <EntityProperty()>
    Friend Property ConnectionConfiguration As MySqlDatabaseConnectionConfiguration
    'methods
    Friend Overrides Function GetFeatures() As DatasourceFeature()
      Dim lFeatures As New List(Of DatasourceFeature)
      lFeatures.AddRange(MyBase.GetFeatures())
      lFeatures.Add(DatasourceFeature.SqlQueries)
      Return lFeatures.ToArray()
    End Function
    Friend NotOverridable Overrides Function CreateConnector(pIdentity As UserIdentity) As DatasourceConnector
      ' The identity is not used; each connector is built from the stored configuration, which
      ' must be set or this call throws.
      Return New MySqlDatabaseConnector(Me, Me.ConnectionConfiguration.GetConnectionString())
    End Function
  End Class
End Namespace
