Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports Xunit

''' <summary>The execution calendar of the management page reads the past task executions of the repository.</summary>
Partial Public Class PagesTests

  <Fact>
  Public Sub TheExecutionCalendarShowsAPastTaskExecution()
    Using lServer As New PagesServer
      Dim lManagement As New PageSession("http://localhost:14999/Management/", "admin", lServer.AdministratorPassword)
      lManagement.Click("Tasks")
      lManagement.Click("Create")
      lManagement.Click("Save And Close", New Dictionary(Of String, String) From {{lManagement.FindFirstWindowTextInput(), "Nightly"}})

      ' A failed run of the task, stored beside the running server as an execution stores it.
      ' This process's runtime, on a root of its own, serves the entity model of the store.
      Dim lFixture As New RuntimeFixture
      Dim lRepository As New Repository(IO.Path.Combine(lServer.Root, "Data", "Repository.db"))
      Dim lTask = lRepository.QueryEntities(Of Task)().Single(Function(qTask) qTask.Name = "Nightly")
      Assert.True(lRepository.PersistEntity(New PastInitiatedTaskExecution With {.Task = lTask, .StartDateTimeUtc = Date.UtcNow.AddSeconds(-2), .EndDateTimeUtc = Date.UtcNow, .Result = PastTaskExecution.PastTaskExecutionResult.Failed}).Success)

      lManagement = New PageSession("http://localhost:14999/Management/", "admin", lServer.AdministratorPassword)
      Dim lAnswer = lManagement.Click("Execution Calendar")
      ' The day view lists the run, the month view colours its day as failed.
      Assert.Contains("Nightly", lAnswer)
      Assert.Contains("background-color:rgb(127,0,0)", lAnswer)
    End Using
  End Sub

End Class
