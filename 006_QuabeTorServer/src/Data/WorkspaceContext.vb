' Shared query helpers that return entities belonging to the current workspace. Every getter
' funnels into GetEntities. It puts a condition matching Entities.Workspace.Current ahead of the
' caller's conditions, then queries the runtime repository. Generic overloads let callers ask for
' a subtype, and the plain overloads default to the base entity type.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime

Namespace Data
  Friend Class WorkspaceContext

#Region "Private"

    ''' <summary>
    ''' With no current workspace, an empty list is returned and no query runs. So no query through
    ''' this class is issued without the workspace condition.
    ''' </summary>
    Private Shared Function GetEntities(Of T As {WorkspaceEntity})(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of T)
      Dim wConditions As List(Of EntityQueryCondition) = Nothing
      If Entities.Workspace.Current Is Nothing Then
        Return New EntityList(Of T)
      Else
        wConditions = New List(Of EntityQueryCondition)
        ' The workspace condition goes first, then the caller's conditions, and all of them are
        ' passed to the repository together.
        wConditions.Add(New EntityPropertyQueryCondition("Workspace", EntityPropertyQueryOperator.Equals, Entities.Workspace.Current))
        wConditions.AddRange(pConditions)
        Return RuntimeContext.Repository.QueryEntities(Of T)(wConditions.ToArray)
      End If
    End Function

#End Region

#Region "Friend"

    Friend Shared Function GetAuthorizations(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of Authorization)
      Return GetEntities(Of Authorization)(pConditions)
    End Function

    Friend Shared Function GetConnections(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of Connection)
      Return GetConnections(Of Connection)(pConditions)
    End Function

    ''' <summary>
    ''' T may be any Connection subtype; the repository is queried for that type, still scoped to
    ''' the current workspace.
    ''' </summary>
    Friend Shared Function GetConnections(Of T As Connection)(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of T)
      Return GetEntities(Of T)(pConditions)
    End Function

    Friend Shared Function GetDatasource(ByVal pName As String) As Datasource
      ' Returns the first datasource whose Name equals pName, or Nothing if there is none. With no
      ' current workspace it always returns Nothing.
      Return GetDatasources(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pName)).FirstOrDefault
    End Function

    Friend Shared Function GetDatasources(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of Datasource)
      Return GetDatasources(Of Datasource)(pConditions)
    End Function

    Friend Shared Function GetDatasources(Of T As Datasource)(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of T)
      Return GetEntities(Of T)(pConditions)
    End Function

    Friend Shared Function GetDatasourceCaches(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of DatasourceCache)
      Return GetEntities(Of DatasourceCache)(pConditions)
    End Function

    Friend Shared Function GetReports(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of Report)
      Return GetReports(Of Report)(pConditions)
    End Function

    ''' <summary>
    ''' Lets callers fetch a specific Report subtype within the current workspace; the plain
    ''' overload asks for Report itself.
    ''' </summary>
    Friend Shared Function GetReports(Of T As Report)(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of T)
      Return GetEntities(Of T)(pConditions)
    End Function

    Friend Shared Function GetTasks(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of Task)
      Return GetEntities(Of Task)(pConditions)
    End Function

    Friend Shared Function GetAlerts(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of Alert)
      Return GetEntities(Of Alert)(pConditions)
    End Function

    Friend Shared Function GetSubscriptions(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of Subscription)
      Return GetEntities(Of Subscription)(pConditions)
    End Function

    Friend Shared Function GetValueTables(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of ValueTable)
      Return GetEntities(Of ValueTable)(pConditions)
    End Function

    Friend Shared Function GetReportDocuments(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of ReportDocument)
      Return GetEntities(Of ReportDocument)(pConditions)
    End Function

    Friend Shared Function GetPastDeployments(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of PastDeployment)
      Return GetEntities(Of PastDeployment)(pConditions)
    End Function

#End Region

  End Class
End Namespace
