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
