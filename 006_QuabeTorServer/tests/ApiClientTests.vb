Imports System.Windows.Forms
Imports QuabeTor.Api.Client
Imports QuabeTor.Interop
Imports Xunit

''' <summary>
''' The API client (007) against the started server's Api endpoint. It lives here because every
''' started server listens on the one port, so all of them run in this project's "Server" collection.
''' </summary>
<Collection("Server")>
Public Class ApiClientTests
  Implements IClassFixture(Of OnPremiseServer)

  Private ReadOnly Client As New ApiConnector(WebServer.Url & "Api", WebServer.AccessKey)

  Public Sub New(pServer As OnPremiseServer)
  End Sub

  <Fact>
  Public Sub TheClientReadsTheRepositoryAndPersistsAndDeletesAnEntity()
    Assert.Equal("___mdsystem", Client.GetAuthenticatedUser().Name)
    Assert.Equal(2, Client.GetLanguages().Count)
    Dim lWorkspace = Client.GetWorkspaces().Single()
    Assert.Equal(lWorkspace.Name, Client.GetWorkspace(lWorkspace.Id).Name)
    Assert.Empty(Client.GetReports(pWorkspace:=lWorkspace))

    Dim lCalendar As New CalendarStructure With {.Id = Guid.NewGuid(), .Name = "Holidays", .DateTimes = {New Date(2026, 12, 24)}}
    Client.Persist(lCalendar)
    Client.Delete(lCalendar.Id)
    Dim lException = Assert.Throws(Of ApiException)(Sub() Client.Delete(lCalendar.Id))
    Assert.Contains("does not exist", lException.Response.Exception.Message)
  End Sub

  <Fact>
  Public Sub ATaskThatIsRequestedStopsAtTheLicenceCheck()
    Dim lTask As New TaskStructure With {.Id = Guid.NewGuid(), .Name = "Task 1", .Workspace = Client.GetWorkspaces().Single(), .Timeout = TimeSpan.FromMinutes(5)}
    Client.Persist(lTask)
    Assert.Equal("Task 1", Client.GetTasks().Single().Name)

    Dim lRequestId = Client.ExecuteTaskAsync(lTask.Id)
    Threading.Thread.Sleep(3000)
    Assert.False(Client.GetRequest(lRequestId).HasBeenProcessed)
  End Sub

  <Fact>
  Public Sub TheClientSignsInWithUsernameAndPasswordAndIsRefusedWithAWrongOne()
    Assert.Equal("___mdsystem", New ApiConnector(WebServer.Url & "Api", "mdsystem", "<MDSYSTEM_PASSWORD>").GetAuthenticatedUser().Name)
    Dim lException = Assert.ThrowsAny(Of Exception)(Sub() Call New ApiConnector(WebServer.Url & "Api", "mdsystem", "wrong").GetLanguages())
    Assert.Contains("authorization failed", lException.Message)
  End Sub

  <Fact>
  Public Sub TheClientListsAMySqlAndAPowerBiDatasource()
    Dim lWorkspace = Client.GetWorkspaces().Single()
    Dim lMySql As New MySqlDatabaseDatasourceStructure With {.Name = "Sales MySQL", .Workspace = lWorkspace,
      .ConnectionConfiguration = New MySqlDatabaseConnectionConfigurationStructure With {.Host = "127.0.0.1", .Database = "quabetor"}}
    Dim lPowerBi As New PowerBiDatasourceStructure With {.Name = "Sales Power BI", .Workspace = lWorkspace, .TenantId = "tenant",
      .AuthenticationType = PowerBiDatasourceStructure.PowerBiAuthenticationType.AzureServicePrincipal}
    Client.Persist(lMySql)
    Client.Persist(lPowerBi)
    Try
      Dim lDatasources = Client.GetDatasources(pWorkspace:=lWorkspace)
      Assert.Equal("quabetor", lDatasources.OfType(Of MySqlDatabaseDatasourceStructure).Single().ConnectionConfiguration.Database)
      Assert.Equal("tenant", lDatasources.OfType(Of PowerBiDatasourceStructure).Single().TenantId)
    Finally
      Client.Delete(lMySql.Id)
      Client.Delete(lPowerBi.Id)
    End Try
  End Sub

  <Fact>
  Public Sub TheClientReadsTheDeploymentConfigurationWithItsProfiles()
    Dim lConfiguration = Client.GetDeploymentConfiguration()
    lConfiguration.Profiles.Add(New DeploymentProfileStructure With {.Name = "Production", .Protocol = WebProtocol.Https, .Host = "production.example"})
    Client.Persist(lConfiguration)
    Dim lProfile = Client.GetDeploymentConfiguration().Profiles.Single()
    Assert.Equal("production.example", lProfile.Host)
    Assert.Equal(WebProtocol.Https, lProfile.Protocol)
  End Sub

  <Fact>
  Public Sub TheClientReadsTheDataExchangeConfiguration()
    Assert.Equal(DataExchangeConfigurationStructure.DataExchangeDatabaseType.None, Client.GetDataExchangeConfiguration().DatabaseType)
  End Sub

  <Fact>
  Public Sub TheClientListsTheReportsThatAUserMayRequest()
    Dim lWorkspace = Client.GetWorkspaces().Single()
    Dim lUser As New UserStructure With {.Name = "Reader", .Language = Client.GetLanguages().First(), .TimeZone = "UTC"}
    Dim lOpenReport As New HtmlReportStructure With {.Name = "Open", .Workspace = lWorkspace}
    Dim lEntities As RootEntityStructure() = {lUser, lOpenReport, New HtmlReportStructure With {.Name = "Closed", .Workspace = lWorkspace},
      New ReportAuthorizationStructure With {.Workspace = lWorkspace, .UserContainer = lUser, .Report = lOpenReport, .Permissions = {ReportAuthorizationStructure.ReportPermission.Request}}}
    For Each lEntity In lEntities
      Client.Persist(lEntity)
    Next
    Try
      Assert.Equal("Open", Client.GetSelfServiceReports(lUser.Id, lWorkspace.Id).Single().Name)
    Finally
      For Each lEntity In lEntities.Reverse()
        Client.Delete(lEntity.Id)
      Next
    End Try
  End Sub

  <Fact>
  Public Sub AReportWithoutDatasourcesIsCopied()
    Dim lWorkspace = Client.GetWorkspaces().Single()
    Dim lReport As New HtmlReportStructure With {.Name = "Monthly", .Workspace = lWorkspace}
    Client.Persist(lReport)
    Try
      Client.CopyReport(lReport.Id, lWorkspace.Id, "Monthly copy", {}, {})
      Client.Delete(Client.GetReports("^Monthly copy$").Single().Id)
    Finally
      Client.Delete(lReport.Id)
    End Try
  End Sub

  <Fact>
  Public Sub ATaskWithoutDatasourcesIsCopied()
    Dim lWorkspace = Client.GetWorkspaces().Single()
    Dim lTask As New TaskStructure With {.Name = "Nightly", .Workspace = lWorkspace, .Timeout = TimeSpan.FromMinutes(5)}
    Client.Persist(lTask)
    Try
      Client.CopyTask(lTask.Id, lWorkspace.Id, "Nightly copy", {}, {}, False)
      Client.Delete(Client.GetTasks("^Nightly copy$").Single().Id)
    Finally
      Client.Delete(lTask.Id)
    End Try
  End Sub

  <Fact>
  Public Sub AReportDocumentIsRequestedWithoutParameterValues()
    Dim lWorkspace = Client.GetWorkspaces().Single()
    Dim lDatasource As New MySqlDatabaseDatasourceStructure With {.Name = "Requested MySQL", .Workspace = lWorkspace, .ConnectionConfiguration = New MySqlDatabaseConnectionConfigurationStructure With {.Host = "127.0.0.1", .Database = "quabetor"}}
    Dim lReport As New HtmlReportStructure With {.Name = "Requested", .Workspace = lWorkspace}
    Client.Persist(lDatasource)
    Client.Persist(lReport)
    Try
      Dim lData = $"{{""WorkspaceId"":""{lWorkspace.Id}"",""DatasourceId"":""{lDatasource.Id}"",""ReportId"":""{lReport.Id}"",""FileType"":0,""UserId"":""{Client.GetAuthenticatedUser().Id}""}}"
      Client.Delete(WebServer.Answer(Of GuidStructure)(Net.Http.HttpMethod.Post, "Api/?Method=RequestReportDocumentsAsync&RequestData=" & Uri.EscapeDataString(lData), "QuabeTorAccessKey", WebServer.AccessKey).Value)
    Finally
      Client.Delete(lReport.Id)
      Client.Delete(lDatasource.Id)
    End Try
  End Sub

  ''' <summary>The sandbox (004) as a user drives it; its form is found by name, as its own start does.</summary>
  <Fact>
  Public Sub TheSandboxSendsAMethodToTheServerAndShowsThePrettyAnswer()
    Dim lPreviousDirectory = Environment.CurrentDirectory
    Environment.CurrentDirectory = IO.Path.GetTempPath()
    Try
      Using lForm = DirectCast(Activator.CreateInstance(Type.GetType("QuabeTor.Api.Sandbox.Ui.MainForm, QuabeTorApiSandbox"), True), Form)
        lForm.Show()
        Dim lFind = Function(pName As String) lForm.Controls.Find(pName, True).Single()
        lFind("CreateRequestGrp_ServiceUrlFld").Text = WebServer.Url & "Api"
        lFind("CreateRequestGrp_AccessKeyFld").Text = WebServer.AccessKey
        With DirectCast(lFind("CreateRequestGrp_MethodFld"), ComboBox)
          .SelectedItem = .Items.Cast(Of Object).Single(Function(pMethod) pMethod.ToString() = "GetLanguages")
        End With
        DirectCast(lFind("CreateRequestGrp_SendRequestBtn"), Button).PerformClick()

        Assert.Equal("Image.016.Success", DirectCast(lFind("RequestHistoryGrp_RequestsLvw"), ListView).Items.Cast(Of ListViewItem).Single().ImageKey)
        Assert.Contains("""Name"": ""English""", lFind("RequestHistoryGrp_ResultFld").Text)
      End Using
    Finally
      IO.File.Delete("settings.cfg")
      Environment.CurrentDirectory = lPreviousDirectory
    End Try
  End Sub

End Class
