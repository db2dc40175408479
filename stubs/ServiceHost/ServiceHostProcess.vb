' Stand-in for the Windows service manager and its WMI view (System.ServiceProcess.ServiceController
' and System.Management's Win32_Service query), which the server restarter (003) calls. Mono's
' ServiceController throws NotImplementedException, and there is no WMI here.
'
' A service here is a program run by mono-service ("mono-service -n:NAME program.exe args"): it
' runs while such a process lives; Stop sends it SIGTERM, which makes mono-service call OnStop and
' exit. Each time a running service is seen, its command line and folder are recorded in
' <common application data>/ServiceHost/<NAME>.service, so that Start can run it again after it
' has stopped. A name matches the -n: argument, or else the program's file name without
' extension. A name that matches nothing falls back to the only service known (running or
' recorded), so that the restarter finds the server whatever name it asks for.
Imports System.Diagnostics
Imports System.Runtime.InteropServices

Namespace ServiceHost

  ''' <summary>One mono-service process or record.</summary>
  Public NotInheritable Class ServiceHostProcess

    Public Property Name As String
    ''' <summary>The process id while it runs, else 0.</summary>
    Public Property ProcessId As Integer
    ''' <summary>The command line: the program (mono) and its arguments.</summary>
    Public Property CommandLine As String()
    Public Property WorkingDirectory As String

    ''' <summary>The full path of the service's program file (the assembly mono-service runs).</summary>
    Public ReadOnly Property ProgramPath As String
      Get
        Dim lIndex = ProgramArgumentIndex(CommandLine)
        If lIndex < 0 Then Return Nothing
        Dim lPath = CommandLine(lIndex)
        If Not Path.IsPathRooted(lPath) AndAlso WorkingDirectory IsNot Nothing Then lPath = Path.Combine(WorkingDirectory, lPath)
        Return Path.GetFullPath(lPath)
      End Get
    End Property

    Public Shared ReadOnly Property RecordFolder As String
      Get
        Dim lFolder = Environment.GetEnvironmentVariable("SERVICEHOST_DATA")
        If String.IsNullOrEmpty(lFolder) Then lFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ServiceHost")
        Return lFolder
      End Get
    End Property

    ''' <summary>The index of the first argument after mono-service.exe that is not an option.</summary>
    Private Shared Function ProgramArgumentIndex(pCommandLine As String()) As Integer
      If pCommandLine Is Nothing Then Return -1
      Dim lHost = Array.FindIndex(pCommandLine, Function(a) a.EndsWith("mono-service.exe", StringComparison.OrdinalIgnoreCase) OrElse a.EndsWith("mono-service", StringComparison.OrdinalIgnoreCase))
      If lHost < 0 Then Return -1
      For i = lHost + 1 To pCommandLine.Length - 1
        If Not pCommandLine(i).StartsWith("-") Then Return i
      Next
      Return -1
    End Function

    Private Shared Function GetServiceName(pCommandLine As String()) As String
      Dim lOption = pCommandLine.FirstOrDefault(Function(a) a.StartsWith("-n:"))
      If lOption IsNot Nothing Then Return lOption.Substring(3)
      Dim lIndex = ProgramArgumentIndex(pCommandLine)
      If lIndex < 0 Then Return Nothing
      Return Path.GetFileNameWithoutExtension(pCommandLine(lIndex))
    End Function

    ''' <summary>The mono-service processes that run now (Linux /proc).</summary>
    Public Shared Function GetRunning() As List(Of ServiceHostProcess)
      Dim lResult As New List(Of ServiceHostProcess)
      If Not Directory.Exists("/proc") Then Return lResult
      For Each lFolder In Directory.GetDirectories("/proc")
        Dim lId As Integer
        If Not Integer.TryParse(Path.GetFileName(lFolder), lId) Then Continue For
        Try
          Dim lCommandLine = File.ReadAllText(Path.Combine(lFolder, "cmdline")).TrimEnd(ChrW(0)).Split(ChrW(0))
          If ProgramArgumentIndex(lCommandLine) < 0 Then Continue For
          Dim lWorkingDirectory As String = Nothing
          Try
            lWorkingDirectory = ReadLink(Path.Combine(lFolder, "cwd"))
          Catch
          End Try
          lResult.Add(New ServiceHostProcess With {.Name = GetServiceName(lCommandLine), .ProcessId = lId, .CommandLine = lCommandLine, .WorkingDirectory = lWorkingDirectory})
        Catch
          ' The process ended while it was read.
        End Try
      Next
      Return lResult
    End Function

    ''' <summary>The services recorded earlier (running or not).</summary>
    Public Shared Function GetRecorded() As List(Of ServiceHostProcess)
      Dim lResult As New List(Of ServiceHostProcess)
      If Not Directory.Exists(RecordFolder) Then Return lResult
      For Each lFile In Directory.GetFiles(RecordFolder, "*.service")
        Try
          Dim lLines = File.ReadAllLines(lFile)
          lResult.Add(New ServiceHostProcess With {.Name = lLines(0), .WorkingDirectory = lLines(1), .CommandLine = lLines.Skip(2).ToArray()})
        Catch
        End Try
      Next
      Return lResult
    End Function

    Friend Sub Record()
      Directory.CreateDirectory(RecordFolder)
      Dim lLines As New List(Of String) From {Name, If(WorkingDirectory, "/")}
      lLines.AddRange(CommandLine)
      File.WriteAllLines(Path.Combine(RecordFolder, SafeFileName(Name) & ".service"), lLines)
    End Sub

    Private Shared Function SafeFileName(pName As String) As String
      Return New String(pName.Select(Function(c) If(Path.GetInvalidFileNameChars().Contains(c) OrElse c = " "c, "_"c, c)).ToArray())
    End Function

    ''' <summary>
    ''' Finds the service by name among the running and the recorded ones, recording every running
    ''' one it sees; falls back to the only known service. Nothing when none is known.
    ''' </summary>
    Public Shared Function Find(pName As String) As ServiceHostProcess
      Dim lRunning = GetRunning()
      For Each lProcess In lRunning
        lProcess.Record()
      Next
      Dim lRecorded = GetRecorded()
      Dim lMatch = lRunning.FirstOrDefault(Function(p) p.Name = pName)
      If lMatch IsNot Nothing Then Return lMatch
      lMatch = lRecorded.FirstOrDefault(Function(p) p.Name = pName)
      If lMatch IsNot Nothing Then Return lMatch
      Dim lNames = lRunning.Select(Function(p) p.Name).Concat(lRecorded.Select(Function(p) p.Name)).Distinct().ToList()
      If lNames.Count = 1 Then
        Return If(lRunning.FirstOrDefault(), lRecorded.First())
      End If
      Return Nothing
    End Function

    ''' <summary>Whether a process of this service's name runs now; sets ProcessId.</summary>
    Public Function Refresh() As Boolean
      Dim lProcess = GetRunning().FirstOrDefault(Function(p) p.Name = Me.Name)
      Me.ProcessId = If(lProcess Is Nothing, 0, lProcess.ProcessId)
      Return lProcess IsNot Nothing
    End Function

    Public Sub SendStop()
      If Me.ProcessId <> 0 Then kill(Me.ProcessId, 15)
    End Sub

    ''' <summary>
    ''' Runs the recorded command line again from its folder, detached. mono-service refuses to
    ''' start while its lock file exists, and a service that ends itself (Environment.Exit in
    ''' OnStop) leaves it behind, so a lock file whose process is gone is removed first.
    ''' </summary>
    Public Sub Launch()
      Dim lLockOption = CommandLine.FirstOrDefault(Function(a) a.StartsWith("-l:"))
      Dim lLockFile As String
      If lLockOption IsNot Nothing Then
        lLockFile = lLockOption.Substring(3)
        If Not Path.IsPathRooted(lLockFile) AndAlso WorkingDirectory IsNot Nothing Then lLockFile = Path.Combine(WorkingDirectory, lLockFile)
      Else
        lLockFile = Path.Combine(Path.GetTempPath(), Path.GetFileName(If(ProgramPath, String.Empty)) & ".lock")
      End If
      If File.Exists(lLockFile) Then
        Dim lPid As Integer
        Dim lText = String.Empty
        Try
          lText = File.ReadAllText(lLockFile).Trim()
        Catch
        End Try
        ' A stopped service may still be ending; its lock is released when it is gone.
        Dim lWatch = Stopwatch.StartNew()
        Do While Integer.TryParse(lText, lPid) AndAlso IsAlive(lPid) AndAlso lWatch.Elapsed < TimeSpan.FromSeconds(30)
          Threading.Thread.Sleep(200)
        Loop
        If Not Integer.TryParse(lText, lPid) OrElse Not IsAlive(lPid) Then File.Delete(lLockFile)
      End If
      Dim lInfo As New ProcessStartInfo(CommandLine(0), String.Join(" ", CommandLine.Skip(1).Select(AddressOf Quote))) With {
        .UseShellExecute = False,
        .WorkingDirectory = If(WorkingDirectory, "/")
      }
      ' mono-service puts the service in the background itself; the caller waits for the status.
      Using lProcess = Process.Start(lInfo)
      End Using
    End Sub

    ''' <summary>Whether the process exists and has not ended (an ended process not yet reaped is a zombie).</summary>
    Public Shared Function IsAlive(pProcessId As Integer) As Boolean
      Try
        Dim lStat = File.ReadAllText("/proc/" & pProcessId.ToString() & "/stat")
        Dim lState = lStat.Substring(lStat.LastIndexOf(")"c) + 2, 1)
        Return lState <> "Z" AndAlso lState <> "X"
      Catch
        Return False
      End Try
    End Function

    Private Shared Function Quote(pArgument As String) As String
      If pArgument.Length > 0 AndAlso Not pArgument.Any(Function(c) Char.IsWhiteSpace(c) OrElse c = """"c) Then Return pArgument
      Return """" & pArgument.Replace("""", "\""") & """"
    End Function

    <DllImport("libc", SetLastError:=True)>
    Private Shared Function kill(pid As Integer, sig As Integer) As Integer
    End Function

    <DllImport("libc", SetLastError:=True)>
    Private Shared Function readlink(path As String, buffer As Byte(), size As IntPtr) As IntPtr
    End Function

    Private Shared Function ReadLink(pPath As String) As String
      Dim lBuffer(4095) As Byte
      Dim lLength = readlink(pPath, lBuffer, New IntPtr(lBuffer.Length)).ToInt64()
      If lLength <= 0 Then Return Nothing
      Return System.Text.Encoding.UTF8.GetString(lBuffer, 0, CInt(lLength))
    End Function

  End Class

End Namespace
