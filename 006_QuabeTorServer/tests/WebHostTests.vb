Imports System.Diagnostics
Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports QuabeTor.Interop
Imports QuabeTor.Server.Persistency.Entities
Imports Xunit

''' <summary>
''' The server as its own process (mono QuabeTor.Server.exe ROOT) on a fresh root folder whose
''' execute.txt holds the given commands; it listens on localhost:14999 and stops with "stop".
''' The access key is the one the user sheet shows for the user that "adduser" makes.
''' </summary>
Public MustInherit Class WebServer
  Implements IDisposable

  Friend Const Url As String = "http://localhost:14999/"
  Friend Shared ReadOnly AccessKey As String = Credentials.CreateAccessKey(Credentials.CredentialsType.Custom, "mdsystem", "<MDSYSTEM_PASSWORD>")

  Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "quabetor-web-" & Guid.NewGuid().ToString("N"))
  Private ReadOnly Output As New Text.StringBuilder
  Private ReadOnly Started As New ManualResetEventSlim(False)
  Private Server As Process

  Protected Sub New(ParamArray pCommands As String())
    Dim lWatch = Stopwatch.StartNew()
    Directory.CreateDirectory(Root)
    File.WriteAllLines(Path.Combine(Root, "execute.txt"), pCommands)
    ' Other servers on this machine may hold the port for a while: the start is tried again then.
    Do
      Do Until IsPortFree() OrElse lWatch.Elapsed > TimeSpan.FromMinutes(3)
        Thread.Sleep(1000)
      Loop
      Dim lInfo As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QuabeTor.Server.exe") & """ """ & Root & """") With {
        .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
      lInfo.EnvironmentVariables("MONO_IOMAP") = "all"
      Server = Process.Start(lInfo)
      AddHandler Server.OutputDataReceived, AddressOf OnOutput
      AddHandler Server.ErrorDataReceived, AddressOf OnOutput
      Server.BeginOutputReadLine()
      Server.BeginErrorReadLine()
      Do Until Started.Wait(500) OrElse Server.HasExited OrElse lWatch.Elapsed > TimeSpan.FromMinutes(4)
      Loop
      If Started.IsSet Then Return
      If Not (Server.WaitForExit(5000) AndAlso Output.ToString().Contains("Address already in use")) OrElse lWatch.Elapsed > TimeSpan.FromMinutes(4) Then Exit Do
      Server.Dispose()
    Loop
    Dispose()
    Throw New Exception("The server did not start:" & Environment.NewLine & Output.ToString())
  End Sub

  Private Shared Function IsPortFree() As Boolean
    Try
      Using lClient As New Net.Sockets.TcpClient("127.0.0.1", 14999)
        Return False
      End Using
    Catch
      Return True
    End Try
  End Function

  Private Sub OnOutput(pSender As Object, pArgs As DataReceivedEventArgs)
    SyncLock Output
      Output.AppendLine(pArgs.Data)
    End SyncLock
    If pArgs.Data IsNot Nothing AndAlso pArgs.Data.StartsWith("The server runs on") Then Started.Set()
  End Sub

  ''' <summary>Sends a request and returns the answer, with the given headers (name, value, name, value ...).</summary>
  Friend Shared Function Send(pMethod As HttpMethod, pPath As String, ParamArray pHeaders As String()) As HttpResponseMessage
    Using lClient As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
      Dim lRequest As New HttpRequestMessage(pMethod, Url & pPath)
      If pMethod <> HttpMethod.Get Then lRequest.Content = New StringContent(String.Empty)
      For lIndex As Integer = 0 To pHeaders.Length - 1 Step 2
        lRequest.Headers.Add(pHeaders(lIndex), pHeaders(lIndex + 1))
      Next
      Return lClient.SendAsync(lRequest).Result
    End Using
  End Function

  ''' <summary>The interop object that a request answers.</summary>
  Friend Shared Function Answer(Of T)(pMethod As HttpMethod, pPath As String, ParamArray pHeaders As String()) As T
    Using lResponse = Send(pMethod, pPath, pHeaders)
      Assert.Equal(Net.HttpStatusCode.OK, lResponse.StatusCode)
      Return DirectCast(InteropContext.Deserialize(lResponse.Content.ReadAsStringAsync().Result), T)
    End Using
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    Try
      If Not Server.HasExited Then
        Server.StandardInput.WriteLine("stop")
        If Not Server.WaitForExit(60000) Then Server.Kill()
      End If
    Catch
    End Try
    Server.Dispose()
    Try
      Directory.Delete(Root, True)
    Catch
    End Try
  End Sub

End Class

Public Class OnPremiseServer
  Inherits WebServer

  Public Sub New()
    MyBase.New("adduser")
  End Sub
End Class

Public Class SaasServer
  Inherits WebServer

  Public Sub New()
    MyBase.New("makesaas", "resethttp")
  End Sub
End Class

''' <summary>The services of the started server, called over HTTP on localhost.</summary>
<Collection("Server")>
Public Class WebHostTests
  Implements IClassFixture(Of OnPremiseServer)

  Public Sub New(pServer As OnPremiseServer)
  End Sub

  <Fact>
  Public Sub TheApiAnswersAMethodForTheAccessKeyAndRefusesARequestWithoutOne()
    Dim lLanguages = WebServer.Answer(Of InteropStructureCollection(Of LanguageStructure))(HttpMethod.Get, "Api/?Method=GetLanguages", "QuabeTorAccessKey", WebServer.AccessKey)
    Assert.Equal({"de", "en"}, lLanguages.Select(Function(pLanguage) pLanguage.Code).OrderBy(Function(pCode) pCode))

    For Each lHeaders In New String()() {New String() {}, New String() {"QuabeTorAccessKey", "no key"}, New String() {"QuabeTorAccessKey", Credentials.CreateAccessKey(Credentials.CredentialsType.Custom, "mdsystem", "wrong")}}
      Using lResponse = WebServer.Send(HttpMethod.Get, "Api/?Method=GetLanguages", lHeaders)
        Assert.Equal(Net.HttpStatusCode.Unauthorized, lResponse.StatusCode)
        Assert.True(lResponse.Headers.Contains("IsFinalQuabeTorUnauthorized"))
      End Using
    Next
  End Sub

  <Fact>
  Public Sub AnApiMethodIsCalledWithItsOwnVerbAndItsParameters()
    Dim lWorkspace = WebServer.Answer(Of InteropStructureCollection(Of WorkspaceStructure))(HttpMethod.Get, "Api/?Method=GetWorkspaces", "QuabeTorAccessKey", WebServer.AccessKey).Single()
    Assert.Equal(lWorkspace.Id, WebServer.Answer(Of WorkspaceStructure)(HttpMethod.Get, "Api/?Method=GetWorkspace&Id=" & lWorkspace.Id.ToString(), "QuabeTorAccessKey", WebServer.AccessKey).Id)

    Assert.Contains("requires HTTP method 'POST'", WebServer.Answer(Of ExceptionStructure)(HttpMethod.Get, "Api/?Method=CopyWorkspace&Id=" & lWorkspace.Id.ToString(), "QuabeTorAccessKey", WebServer.AccessKey).Message)
    Assert.Contains("requires the parameter 'CopiedWorkspaceName'", WebServer.Answer(Of ExceptionStructure)(HttpMethod.Post, "Api/?Method=CopyWorkspace&Id=" & lWorkspace.Id.ToString(), "QuabeTorAccessKey", WebServer.AccessKey).Message)
    Assert.Contains("'NoSuchMethod' does not exist", WebServer.Answer(Of ExceptionStructure)(HttpMethod.Get, "Api/?Method=NoSuchMethod", "QuabeTorAccessKey", WebServer.AccessKey).Message)
  End Sub

  <Fact>
  Public Sub TheDesignerServiceRefusesARequestWithoutAServiceTokenItKnows()
    ' Without Windows sign-in only a token that a report's page handed out lets a request in.
    For Each lHeaders In New String()() {New String() {}, New String() {"QuabeTorServiceToken", "unknown"}}
      Using lResponse = WebServer.Send(HttpMethod.Post, "Designer/?RequestType=IsAlive", lHeaders)
        Assert.Equal(Net.HttpStatusCode.Unauthorized, lResponse.StatusCode)
      End Using
    Next
  End Sub

  ''' <summary>Each use of a service token (the designer's) keeps it for an hour from then, not an hour more.</summary>
  <Fact>
  Public Sub AServiceTokenIsKeptForAnHourFromItsLastUse()
    Dim lToken As New QuabeTor.Server.Services.ServiceToken(Nothing)
    lToken.ExtendExpiration()
    lToken.ExtendExpiration()
    Assert.InRange(lToken.ExpirationDateTimeUtc, Date.UtcNow.AddMinutes(59), Date.UtcNow.AddMinutes(60))
  End Sub

  <Fact>
  Public Sub TheDeploymentServiceTellsVersionAndRuntimeToTheKeyThatTheDeploymentSends()
    Assert.Equal(3006009100L, WebServer.Answer(Of Int64Structure)(HttpMethod.Get, "Deployment/?Method=GetVersion", "AccessKey", WebServer.AccessKey).Value)
    Assert.NotEqual(Guid.Empty, WebServer.Answer(Of GuidStructure)(HttpMethod.Get, "Deployment/?Method=GetRuntimeId", "AccessKey", WebServer.AccessKey).Value)
    Assert.Contains("not supported", WebServer.Answer(Of ExceptionStructure)(HttpMethod.Get, "Deployment/?Method=Undeploy", "AccessKey", WebServer.AccessKey).Message)
    Using lResponse = WebServer.Send(HttpMethod.Get, "Deployment/?Method=GetVersion")
      Assert.Equal(Net.HttpStatusCode.Unauthorized, lResponse.StatusCode)
    End Using

    ' A deployment through the API asks the target for its runtime first: here it is this server.
    Dim lWorkspace = WebServer.Answer(Of InteropStructureCollection(Of WorkspaceStructure))(HttpMethod.Get, "Api/?Method=GetWorkspaces", "QuabeTorAccessKey", WebServer.AccessKey).Single()
    Dim lDeployment = "Api/?Method=DeploySelectedWorkspaceContent&Host=localhost&Port=14999&Protocol=Http&WorkspaceId=" & lWorkspace.Id.ToString() & "&EntityIds=" & Guid.NewGuid().ToString() & "&AccessKey="
    Assert.Equal("CannotDeployToSameInstanceException", WebServer.Answer(Of ExceptionStructure)(HttpMethod.Post, lDeployment & Uri.EscapeDataString(WebServer.AccessKey), "QuabeTorAccessKey", WebServer.AccessKey).Type)
    Assert.Contains("Unauthorized", WebServer.Answer(Of ExceptionStructure)(HttpMethod.Post, lDeployment & "wrong", "QuabeTorAccessKey", WebServer.AccessKey).Message)
  End Sub

  <Fact>
  Public Sub TheRootLeadsToTheDefaultFolderAndAFolderWithoutServiceIsNotFound()
    Using lResponse = WebServer.Send(HttpMethod.Get, String.Empty)
      Assert.Equal(Net.HttpStatusCode.Found, lResponse.StatusCode)
      Assert.Equal("/Management/", lResponse.Headers.Location.OriginalString)
    End Using
    Using lResponse = WebServer.Send(HttpMethod.Get, "NoSuchFolder/")
      Assert.Equal(Net.HttpStatusCode.NotFound, lResponse.StatusCode)
    End Using
    ' The management pages ask the browser for a login, again after an empty password.
    For Each lHeaders In New String()() {New String() {}, New String() {"Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("admin:"))}}
      Using lResponse = WebServer.Send(HttpMethod.Get, "Management/", lHeaders)
        Assert.Equal(Net.HttpStatusCode.Unauthorized, lResponse.StatusCode)
        Assert.Equal("Basic", lResponse.Headers.WwwAuthenticate.Single().Scheme)
      End Using
    Next
  End Sub

End Class

''' <summary>The SaaS edition's heartbeat and metrics endpoints.</summary>
<Collection("Server")>
Public Class SaasWebHostTests
  Implements IClassFixture(Of SaasServer)

  Public Sub New(pServer As SaasServer)
  End Sub

  <Fact>
  Public Sub HeartbeatAndMetricsAnswer()
    Using lResponse = WebServer.Send(HttpMethod.Get, "Heartbeat-do-not-delete/")
      Assert.Equal(Net.HttpStatusCode.OK, lResponse.StatusCode)
      Assert.Equal("3.6.9", lResponse.Headers.GetValues("mad-version").Single())
      Assert.Contains("State: Running", lResponse.Content.ReadAsStringAsync().Result)
    End Using

    Using lResponse = WebServer.Send(HttpMethod.Get, "Metrics/?AccessKey=<METRICS_ACCESS_KEY>")
      Assert.Equal(Net.HttpStatusCode.OK, lResponse.StatusCode)
      Dim lMetrics = lResponse.Content.ReadAsStringAsync().Result
      Assert.Contains("mad_http_request_total{method=""GET"",folder=""/Heartbeat-do-not-delete/"",code=""200""", lMetrics)
      Assert.DoesNotContain("dotnet_", lMetrics)
    End Using
    Using lResponse = WebServer.Send(HttpMethod.Get, "Metrics/?AccessKey=wrong")
      Assert.Equal(Net.HttpStatusCode.Unauthorized, lResponse.StatusCode)
    End Using
  End Sub

End Class
