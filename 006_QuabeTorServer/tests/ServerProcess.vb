Imports System.Diagnostics
Imports System.IO
Imports System.Threading

''' <summary>
''' Runs the server program as its own process on a root folder, as the README's start command
''' does (mono QuabeTor.Server.exe ROOT, with MONO_IOMAP=all), and stops it with the input line
''' "stop".
''' </summary>
Friend NotInheritable Class ServerProcess
  Implements IDisposable

  Friend Shared ReadOnly Property ProgramPath As String
    Get
      Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QuabeTor.Server.exe")
    End Get
  End Property

  Friend Shared Function CreateRoot() As String
    Dim lRoot = Path.Combine(Path.GetTempPath(), "quabetor-test-" & Guid.NewGuid().ToString("N"))
    Directory.CreateDirectory(lRoot)
    Return lRoot
  End Function

  ''' <summary>Removes a root folder made by CreateRoot; a folder still in use stays.</summary>
  Friend Shared Sub DeleteRoot(pRoot As String)
    Try
      Directory.Delete(pRoot, True)
    Catch
    End Try
  End Sub

  Private ReadOnly _Process As Process
  Private ReadOnly _Output As New Text.StringBuilder
  Private ReadOnly _Started As New ManualResetEventSlim(False)

  Friend ReadOnly Property Root As String

  Friend ReadOnly Property Output As String
    Get
      SyncLock _Output
        Return _Output.ToString()
      End SyncLock
    End Get
  End Property

  Private Sub New(pRoot As String)
    Root = pRoot
    Dim lInfo As New ProcessStartInfo("mono", """" & ProgramPath & """ """ & pRoot & """") With {
      .UseShellExecute = False,
      .RedirectStandardInput = True,
      .RedirectStandardOutput = True,
      .RedirectStandardError = True,
      .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
    }
    lInfo.EnvironmentVariables("MONO_IOMAP") = "all"
    _Process = New Process With {.StartInfo = lInfo}
    AddHandler _Process.OutputDataReceived, AddressOf OnOutput
    AddHandler _Process.ErrorDataReceived, AddressOf OnOutput
    _Process.Start()
    _Process.BeginOutputReadLine()
    _Process.BeginErrorReadLine()
  End Sub

  Private Sub OnOutput(pSender As Object, pArgs As DataReceivedEventArgs)
    If pArgs.Data Is Nothing Then Return
    SyncLock _Output
      _Output.AppendLine(pArgs.Data)
    End SyncLock
    If pArgs.Data.StartsWith("The server runs on") Then _Started.Set()
  End Sub

  ''' <summary>Starts the server and waits until it reports that it runs; throws with its output otherwise.</summary>
  Friend Shared Function Start(pRoot As String) As ServerProcess
    WaitForFreePort()
    Dim lServer As New ServerProcess(pRoot)
    Dim lWatch = Stopwatch.StartNew()
    Do Until lServer._Started.Wait(500)
      If lServer._Process.HasExited OrElse lWatch.Elapsed > TimeSpan.FromMinutes(3) Then
        lServer.Dispose()
        Throw New Exception("The server did not start:" & Environment.NewLine & lServer.Output)
      End If
    Loop
    Return lServer
  End Function

  ''' <summary>Waits until no process holds the server's HTTP port (a server that has just ended may still).</summary>
  Friend Shared Sub WaitForFreePort()
    Dim lWatch = Stopwatch.StartNew()
    Do
      Dim lListener As New Net.Sockets.TcpListener(Net.IPAddress.Any, 14999)
      Try
        lListener.Start()
        lListener.Stop()
        Return
      Catch When lWatch.Elapsed < TimeSpan.FromMinutes(2)
        Thread.Sleep(500)
      End Try
    Loop
  End Sub

  ''' <summary>Asks the server to stop and returns its exit code.</summary>
  Friend Function [Stop]() As Integer
    _Process.StandardInput.WriteLine("stop")
    _Process.StandardInput.Flush()
    If Not _Process.WaitForExit(120000) Then Throw New Exception("The server did not stop:" & Environment.NewLine & Output)
    _Process.WaitForExit()
    Return _Process.ExitCode
  End Function

  Friend ReadOnly Property HasExited As Boolean
    Get
      Return _Process.HasExited
    End Get
  End Property

  Public Sub Dispose() Implements IDisposable.Dispose
    Try
      If Not _Process.HasExited Then _Process.Kill()
    Catch
    End Try
    _Process.Dispose()
  End Sub

  ''' <summary>Reads a scalar from a repository file with the server's SQLite library.</summary>
  Friend Shared Function QueryScalar(pDatabasePath As String, pSql As String) As Object
    Using lConnection As New System.Data.SQLite.SQLiteConnection("Data Source=" & pDatabasePath & ";Version=3")
      lConnection.Open()
      Using lCommand As New System.Data.SQLite.SQLiteCommand(pSql, lConnection)
        Return lCommand.ExecuteScalar()
      End Using
    End Using
  End Function

  ''' <summary>The body status of a GET, or 0 when nothing answers.</summary>
  Friend Shared Function GetStatus(pUrl As String) As Integer
    Dim lRequest = DirectCast(Net.WebRequest.Create(pUrl), Net.HttpWebRequest)
    lRequest.Timeout = 10000
    Try
      Using lResponse = DirectCast(lRequest.GetResponse(), Net.HttpWebResponse)
        Return CInt(lResponse.StatusCode)
      End Using
    Catch lException As Net.WebException When lException.Response IsNot Nothing
      Return CInt(DirectCast(lException.Response, Net.HttpWebResponse).StatusCode)
    Catch
      Return 0
    End Try
  End Function

End Class

''' <summary>The tests that start servers share the HTTP port, so they run one after another.</summary>
<Xunit.CollectionDefinition("Server", DisableParallelization:=True)>
Public Class ServerCollection
End Class
