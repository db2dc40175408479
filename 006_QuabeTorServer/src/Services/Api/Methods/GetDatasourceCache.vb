' Returns the cache entity for one datasource, identified by the DatasourceId parameter. Execute
' queries the DatasourceCache entities whose Datasource equals that GUID. It throws a message
' naming the ID when none match, and otherwise converts the first match.
Imports QuabeTor.Interop
Imports QuabeTor.Server.Interop
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime

Namespace Services.Api.Methods

  Friend Class GetDatasourceCache
    Inherits ApiMethod

    Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"

    Friend Sub New(pRequest As Http.HttpRequest)
      MyBase.New(pRequest)
    End Sub

    Friend Overrides Function Execute() As IInteropObject
      Dim vDatasourceCaches As EntityList(Of DatasourceCache)

      ValidateParameters(ParameterValidationType.All, "DatasourceId")

      vDatasourceCaches = RuntimeContext.Repository.QueryEntities(Of DatasourceCache)(
        New EntityPropertyQueryCondition(NameOf(Persistency.Entities.DatasourceCache.Datasource), EntityPropertyQueryOperator.Equals, New Guid(Request.Parameters("DatasourceId")))
      )
      ' If several caches match, only the first one returned is used; a malformed ID has already
      ' failed in the Guid constructor.
      If vDatasourceCaches.Count = 0 Then Throw New Exception($"A datasource cache for the datasource with ID '{Request.Parameters("DatasourceId")}' does not exist.")

      Return InteropConverter.ConvertToInteropStructure(vDatasourceCaches.First)
    End Function

  End Class

End Namespace
