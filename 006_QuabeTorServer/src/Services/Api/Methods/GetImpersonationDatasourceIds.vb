' Handles a GET API call that reports which datasources support impersonation. Given ReportId, it
' collects the distinct impersonation-capable datasources the report references. Given
' DatasourceId, it checks that one datasource. ReportId wins when both are present. The result is
' always a single string, empty when nothing qualifies.
Imports QuabeTor.Interop
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime

Namespace Services.Api.Methods

  Friend Class GetImpersonationDatasourceIds
    Inherits ApiMethod

    Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"

    Friend Sub New(pRequest As Http.HttpRequest)
      MyBase.New(pRequest)
    End Sub

    Friend Overrides Function Execute() As IInteropObject
      Dim vReport As Report = Nothing
      Dim vDatasource As Datasource = Nothing
      Dim vDatasourceIds As New List(Of String)

      If Request.Parameters.ContainsKey("ReportId") = True Then
        vReport = RuntimeContext.Repository.QueryEntity(Of Report)(New Guid(Request.Parameters("ReportId")))
        If vReport Is Nothing Then Throw New Exception("Report '" & Request.Parameters("ReportId") & "' does not exist.")

        ' Only references to datasources with the Impersonation feature count. The Contains check
        ' keeps one id per datasource even when the report references it several times.
        For Each vReference As Persistency.EntityReference In vReport.GetReferences
          If TypeOf vReference.ReferencedEntity Is Datasource _
             AndAlso vReference.ReferencedEntity.CastAs(Of Datasource).HasFeatures(Persistency.Entities.DatasourceFeature.Impersonation) = True Then
            If vDatasourceIds.Contains(vReference.ReferencedEntity.Id.ToString) = False Then vDatasourceIds.Add(vReference.ReferencedEntity.Id.ToString)
          End If
        Next

        ' Ids are joined with "☼", for example two matches give "id1☼id2", and no matches give an
        ' empty string.
        Return New StringStructure(String.Join("☼", vDatasourceIds.ToArray))

      ElseIf Request.Parameters.ContainsKey("DatasourceId") = True Then
        vDatasource = RuntimeContext.Repository.QueryEntity(Of Datasource)(New Guid(Request.Parameters("DatasourceId")))
        If vDatasource Is Nothing Then Throw New Exception("Datasource '" & Request.Parameters("DatasourceId") & "' does not exist.")
        If vDatasource.HasFeatures(Persistency.Entities.DatasourceFeature.Impersonation) = True Then
          Return New StringStructure(vDatasource.Id.ToString)
        Else
          ' An empty string means the datasource lacks impersonation, matching a report with no
          ' qualifying datasources.
          Return New StringStructure(String.Empty)
        End If
      Else
        Throw New Exception("Query parameter 'ReportId' or 'DatasourceId' have to be provided.")
      End If
    End Function

  End Class

End Namespace
