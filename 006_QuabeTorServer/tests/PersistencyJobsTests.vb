Imports System.Data.SQLite
Imports System.IO
Imports System.Threading
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports Xunit

''' <summary>
''' Jobs on stored entities: the tasks of the two kinds of subscription, a directory
''' synchronization, the repository's connection and the cleaning of the execution history.
''' </summary>
<Collection("Server")>
Public Class PersistencyJobsTests
  Implements IClassFixture(Of RuntimeFixture)

  Private ReadOnly _Fixture As RuntimeFixture

  Public Sub New(pFixture As RuntimeFixture)
    _Fixture = pFixture
  End Sub

  Private ReadOnly Property Repository As Repository
    Get
      Return RuntimeContext.Repository
    End Get
  End Property

  <Fact>
  Public Sub EachTaskOfASubscriptionCarriesItsCustomFilterOnce()
    Dim lSubscription As New ReportSubscription With {.User = New User With {.Language = Repository.QueryEntities(Of Language)().First()}, .CustomFilters = New DatasourceFilterCollection}
    lSubscription.Specification.Report = New CsvReport With {.Name = "Csv"}
    lSubscription.CustomFilters.Filters.Add(New Filter With {.FieldName = "Region"})
    Dim lCreateTask = GetType(ReportSubscription).GetMethod("CreateTask", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
    For lRun = 1 To 2
      Dim lTask = DirectCast(lCreateTask.Invoke(lSubscription, Nothing), QuabeTor.Server.Persistency.Entities.Task)
      Assert.Single(lTask.Actions.OfType(Of CreateReportDocumentAction)().Single().Specification.CustomPreparationActions)
    Next
    Assert.Empty(lSubscription.Specification.CustomPreparationActions)
  End Sub

  <Fact>
  Public Sub EachTaskOfADatasourceObjectSubscriptionCarriesItsCustomFilterOnce()
    Dim lSubscription As New DatasourceObjectSubscription With {.User = New User With {.Language = Repository.QueryEntities(Of Language)().First()}, .CustomFilters = New DatasourceFilterCollection, .Specification = New CreateReportDocumentFromDatasourceObjectSpecification}
    lSubscription.CustomFilters.Filters.Add(New Filter With {.FieldName = "Region"})
    Dim lCreateTask = GetType(DatasourceObjectSubscription).GetMethod("CreateTask", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
    For lRun = 1 To 2
      Dim lTask = DirectCast(lCreateTask.Invoke(lSubscription, Nothing), QuabeTor.Server.Persistency.Entities.Task)
      Assert.Single(lTask.Actions.OfType(Of CreateReportDocumentAction)().Single().Specification.CustomPreparationActions)
    Next
    Assert.Empty(lSubscription.Specification.CustomPreparationActions)
  End Sub

  <Fact>
  Public Sub APasswordChangedInTheDirectoryReachesTheUser()
    Dim lId = Guid.NewGuid().ToString("N")
    Dim lFile = Path.Combine(_Fixture.Root, lId & ".csv")
    Dim lDirectory As New CsvFileUserDirectory With {.Name = "Csv " & lId, .FilePath = lFile}
    Assert.True(Repository.PersistEntity(lDirectory).Success)
    For Each lPassword In {"old", "new"}
      File.WriteAllText(lFile, $"user;{lId};User {lId};{lId};0;en;;UTC;en-US;False;;True;login;{lPassword}")
      lDirectory.Synchronize()
    Next
    Dim lUser = Repository.QueryEntities(Of User)(New EntityPropertyQueryCondition("UserDirectoryId", EntityPropertyQueryOperator.Equals, lId)).Single()
    Assert.Equal("new", lUser.CustomPassword.PlainText)
  End Sub

  <Fact>
  Public Sub TheRepositoryConnectionWaitsWhileTheFileIsLocked()
    Using Repository.CreateExclusiveWriteContext()
      Using lCommand As New SQLiteCommand("PRAGMA busy_timeout;", Repository.Connection)
        Assert.Equal(Integer.MaxValue, Convert.ToInt32(lCommand.ExecuteScalar()))
      End Using
    End Using
  End Sub

  <Fact>
  Public Sub CleaningTheHistoryEndsPastAnExecutionItCannotDelete()
    Dim lWorkspace As New Workspace With {.Name = "Workspace " & Guid.NewGuid().ToString("N")}
    Dim lUser As New User With {.Name = "User " & Guid.NewGuid().ToString("N"), .Type = QuabeTor.Server.Security.UserType.StandardUser, .Language = Repository.QueryEntities(Of Language)().First()}
    Dim lTask = QuabeTor.Server.Persistency.Entities.Task.Create(lWorkspace)
    lTask.Name = "Task"
    Dim lRequest As New ExecuteTaskRequest With {.Task = lTask, .User = lUser}
    Dim lExecution As New PastRequestedTaskExecution With {.Request = lRequest, .StartDateTimeUtc = New DateTime(2000, 1, 1), .EndDateTimeUtc = New DateTime(2000, 1, 1)}
    For Each lEntity As RootEntity In {lWorkspace, lUser, lTask, lRequest, lExecution}
      Assert.True(Repository.PersistEntity(lEntity).Success)
    Next
    ' With its request gone from the file, the execution stays after every pass.
    Using lConnection As New SQLiteConnection("Data Source=" & RuntimeContext.RepositoryPath)
      lConnection.Open()
      Using lCommand As New SQLiteCommand("DELETE FROM [Entity] WHERE [Id]=@Id", lConnection)
        lCommand.Parameters.AddWithValue("Id", lRequest.Id.ToString())
        lCommand.ExecuteNonQuery()
      End Using
    End Using

    Dim lDomain = AppDomain.CreateDomain("Cli", Nothing, AppDomain.CurrentDomain.SetupInformation)
    Try
      Dim lRunner = CType(lDomain.CreateInstanceAndUnwrap(GetType(CleanHistoryRunner).Assembly.FullName, GetType(CleanHistoryRunner).FullName), CleanHistoryRunner)
      Assert.Contains(lRunner.Run(RuntimeContext.RepositoryPath), Function(pLine) pLine.StartsWith("No more pages"))
    Finally
      AppDomain.Unload(lDomain)
    End Try
  End Sub

  <Fact>
  Public Sub ATaskRunThroughTheApiIsAnsweredWhileNoEngineRuns()
    ' These tests start no execution engine, so the request is never processed.
    Dim lWorkspace As New Workspace With {.Name = "Workspace " & Guid.NewGuid().ToString("N")}
    Dim lTask = QuabeTor.Server.Persistency.Entities.Task.Create(lWorkspace)
    lTask.Name = "Task"
    For Each lEntity As RootEntity In {lWorkspace, lTask}
      Assert.True(Repository.PersistEntity(lEntity).Success)
    Next
    Dim lService As New QuabeTor.Server.Services.Api.ApiService
    lService.Initialize()
    Dim lAnswer As Byte() = Nothing
    Dim lCaller As New Thread(Sub() lAnswer = lService.ProcessRequest(New QuabeTor.Server.Http.HttpRequest(New QuabeTor.Server.Data.Url("http", "localhost", 14999, "Api"), "POST", New Dictionary(Of String, String) From {
      {"Method", "ExecuteTask"}, {"TaskId", lTask.Id.ToString()}}, {}, Repository.QueryEntities(Of User)().First(Function(q) q.Type = QuabeTor.Server.Security.UserType.Administrator))).Content) With {.IsBackground = True}
    lCaller.Start()
    Assert.True(lCaller.Join(TimeSpan.FromSeconds(10)))
    Assert.Contains("not running", System.Text.Encoding.UTF8.GetString(lAnswer))
  End Sub

  <Fact>
  Public Sub AFileThatCannotBeOpenedLeavesNoLockOfTheRepositoryBehind()
    Dim lFolder = Path.Combine(_Fixture.Root, Guid.NewGuid().ToString("N"))
    Directory.CreateDirectory(lFolder)
    Dim lRepository As New Repository(Path.Combine(lFolder, "Repository.db"))
    Dim lAttempt = Function(pAction As System.Action) New Thread(Sub()
                                                            Try
                                                              pAction()
                                                            Catch
                                                            End Try
                                                          End Sub) With {.IsBackground = True}
    ' Without its folder the file cannot be opened by a reader; a commit follows once it is back.
    Directory.Delete(lFolder, True)
    Dim lReader = lAttempt(Sub() lRepository.QueryEntities(Of Workspace)())
    lReader.Start()
    lReader.Join()
    Directory.CreateDirectory(lFolder)
    Dim lWriter = lAttempt(Sub() lRepository.PersistEntity(New Workspace With {.Name = "Workspace"}))
    lWriter.Start()
    Assert.True(lWriter.Join(TimeSpan.FromSeconds(10)))
  End Sub

  <Fact>
  Public Sub ADeploymentPassesOverAnEntityThatIsNeitherReportNorTask()
    Dim lWorkspace As New Workspace With {.Name = "Workspace " & Guid.NewGuid().ToString("N")}
    Assert.True(Repository.PersistEntity(lWorkspace).Success)
    Dim lResult = Repository.DeployEntities("Deployment", "", "Source", True, New ValueTable With {.Name = "Values", .Workspace = lWorkspace})
    Assert.Equal(QuabeTor.Server.Deployment.DeploymentResultType.Success, lResult.Type)
  End Sub
End Class

''' <summary>
''' Cleans the history older than ten years as the CLI does, in a domain of its own (the CLI sets
''' up the entity model apart from the runtime these tests start); stops after 10 s.
''' </summary>
Public Class CleanHistoryRunner
  Inherits MarshalByRefObject

  Public Function Run(pRepositoryPath As String) As String()
    Dim lLines As New List(Of String)
    Call New CliHelper(pRepositoryPath).CleanHistory(New CancellationTokenSource(TimeSpan.FromSeconds(10)), 3650, -1, True, AddressOf lLines.Add, False)
    Return lLines.ToArray()
  End Function
End Class
