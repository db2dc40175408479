' Abstract datasource base that reports SQL queries as its only feature unless a subclass
' overrides GetFeatures.
Namespace Persistency.Entities
Friend MustInherit Class SqlDatasource
  Inherits Datasource

  Protected Sub New()
    MyBase.New()
  End Sub

  Friend Overrides Function GetFeatures() As DatasourceFeature()
    Return {DatasourceFeature.SqlQueries}
  End Function
End Class
End Namespace
