' Persisted datasource entity that adds a stored connection configuration to the base SQL
' datasource. It reports SQL query support on top of the inherited features. When a connector is
' requested, it builds one from the configuration's connection string.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class MicrosoftSqlServerDatabaseDatasource
    Inherits SqlDatasource

#Region "Properties"

#Region "Persisted"

#Region "ConnectionConfiguration"
    <EntityProperty()>
    Friend Property ConnectionConfiguration As MicrosoftSqlServerDatabaseConnectionConfiguration = Nothing
#End Region

#End Region

#Region "Not Persisted"

#End Region

#End Region

    Friend Overrides Function GetFeatures() As DatasourceFeature()
      Dim lFeatures As New List(Of DatasourceFeature)
      lFeatures.AddRange(MyBase.GetFeatures)

      ' Added after the inherited features, so the base list keeps its order; the list is not
      ' checked for duplicates.
      lFeatures.Add(DatasourceFeature.SqlQueries)

      Return lFeatures.ToArray
    End Function

#Region "Connector"

    Friend NotOverridable Overrides Function CreateConnector(pIdentity As UserIdentity) As Server.Connectors.DatasourceConnector
      ' pIdentity is not passed on, and ConnectionConfiguration is dereferenced directly, so it
      ' must be set before a connector is created.
      Return New Server.Connectors.Sql.MicrosoftSqlServer.MicrosoftSqlServerDatabaseConnector(Me, ConnectionConfiguration.GetConnectionString)
    End Function

#End Region

  End Class
End Namespace
