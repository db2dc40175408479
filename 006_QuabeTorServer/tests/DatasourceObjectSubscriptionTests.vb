Imports System.Reflection
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports Xunit

''' <summary>The task that a datasource object subscription builds for each of its runs.</summary>
<Collection("Server")>
Public Class DatasourceObjectSubscriptionTests
  Implements IClassFixture(Of RuntimeFixture)

  Public Sub New(pFixture As RuntimeFixture)
  End Sub

  <Fact>
  Public Sub EachRunsTaskTakesTheCustomFiltersOnce()
    Dim lSubscription As New DatasourceObjectSubscription With {
      .Specification = New CreateReportDocumentFromDatasourceObjectSpecification(),
      .CustomFilters = New DatasourceFilterCollection(),
      .User = New User With {.Language = RuntimeContext.Repository.QueryEntities(Of Language)().First()}}
    lSubscription.CustomFilters.Filters.Add(New Filter With {.FieldName = "Region"})
    Dim lCreateTask = GetType(DatasourceObjectSubscription).GetMethod("CreateTask", BindingFlags.Instance Or BindingFlags.NonPublic)

    For lRun = 1 To 2
      Dim lTask = CType(lCreateTask.Invoke(lSubscription, Nothing), QuabeTor.Server.Persistency.Entities.Task)
      Assert.Single(CType(lTask.Actions.First(), CreateReportDocumentAction).Specification.CustomPreparationActions)
    Next
    Assert.Empty(lSubscription.Specification.CustomPreparationActions)
  End Sub

End Class
