Imports System.Diagnostics
Imports System.IO
Imports System.ServiceProcess
Imports Xunit

''' <summary>
''' The restarter (003) stops the server's service, waits for its program file and starts it
''' again, through the service manager stand-in (stubs/ServiceHost). These are the calls it makes,
''' against the server run as a service by mono-service.
''' </summary>
<Collection("Server")>
Public Class RestarterTests

  <Fact>
  Public Sub TheServiceIsStoppedAndStartedAgain()
    Dim lRoot = ServerProcess.CreateRoot()
    Dim lServiceName = "QuabeTorTest" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Dim lLockFile = Path.Combine(lRoot, "service.lock")
    Dim lServiceData = Path.Combine(lRoot, "ServiceHost")
    Environment.SetEnvironmentVariable("SERVICEHOST_DATA", lServiceData)

    ServerProcess.WaitForFreePort()
    Dim lInfo As New ProcessStartInfo("mono-service", "-l:" & lLockFile & " -n:" & lServiceName & " """ & ServerProcess.ProgramPath & """ """ & lRoot & """") With {
      .UseShellExecute = False,
      .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
    }
    lInfo.EnvironmentVariables("MONO_IOMAP") = "all"
    lInfo.EnvironmentVariables("SERVICEHOST_DATA") = lServiceData
    Using lHost = Process.Start(lInfo)
      lHost.WaitForExit(60000)
    End Using

    Dim lController As New ServiceController(lServiceName)
    Try
      lController.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromMinutes(1))
      WaitForHttp(401)
      Dim lFirstProcessId = CInt(File.ReadAllText(lLockFile).Trim())

      ' The restarter (003) stops the service, waits for its program file and starts it again.
      Dim lRestarter As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Restarter.exe") & """") With {.UseShellExecute = False}
      lRestarter.EnvironmentVariables("MONO_IOMAP") = "all"
      lRestarter.EnvironmentVariables("SERVICEHOST_DATA") = lServiceData
      Using lProcess = Process.Start(lRestarter)
        Assert.True(lProcess.WaitForExit(300000))
        Assert.Equal(0, lProcess.ExitCode)
      End Using

      lController.Refresh()
      lController.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromMinutes(1))
      WaitForHttp(401)
      Assert.NotEqual(lFirstProcessId, CInt(File.ReadAllText(lLockFile).Trim()))
    Finally
      Try
        lController.Refresh()
        If lController.Status = ServiceControllerStatus.Running Then
          lController.Stop()
          lController.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromMinutes(2))
        End If
      Catch
      End Try
      Environment.SetEnvironmentVariable("SERVICEHOST_DATA", Nothing)
      ServerProcess.DeleteRoot(lRoot)
    End Try
  End Sub

  Private Shared Sub WaitForHttp(pStatus As Integer)
    Dim lWatch = Stopwatch.StartNew()
    Do Until ServerProcess.GetStatus("http://localhost:14999/Management/") = pStatus
      If lWatch.Elapsed > TimeSpan.FromMinutes(2) Then Throw New Exception("The service does not answer.")
      Threading.Thread.Sleep(500)
    Loop
  End Sub

End Class
