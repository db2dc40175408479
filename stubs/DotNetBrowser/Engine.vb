' Stand-in for the embedded Chromium library that the server's web content extraction calls (not
' served). The work is handed on to this machine's Chromium (Debian package chromium, run as
' "chromium --headless" from the PATH): an engine starts one Chromium with the engine's options
' (user data folder, proxy, accepted language, switches) and a remote-debugging port when its
' first browser needs it, and ends it on Dispose; each browser is a page of it, commanded over the
' remote-debugging protocol (see DevTools.vb): loading with the engine's cookies, reading the
' document, running scripts, pictures. The licence key is kept and not checked; the
' injected-script, authentication, certificate and header handlers are kept but not called.
Imports DotNetBrowser.Browser
Imports DotNetBrowser.Cookies
Imports DotNetBrowser.Net
Imports DotNetBrowser.Net.Proxy

Namespace DotNetBrowser.Logging

  ''' <summary>Where the engine writes each Chromium command line and its error output.</summary>
  Public NotInheritable Class LoggerProvider

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Instance As New LoggerProvider

    Public Property FileLoggingEnabled As Boolean = False
    Public Property OutputFile As String = String.Empty
    Public Property Level As Diagnostics.SourceLevels = Diagnostics.SourceLevels.Off

    Friend Sub Write(pMessage As String)
      If FileLoggingEnabled AndAlso Level <> Diagnostics.SourceLevels.Off AndAlso Not String.IsNullOrEmpty(OutputFile) Then
        SyncLock Me
          File.AppendAllText(OutputFile, DateTime.Now.ToString("s") & " " & pMessage & Environment.NewLine)
        End SyncLock
      End If
    End Sub

  End Class

End Namespace

Namespace DotNetBrowser.Engine

  Public Enum RenderingMode
    OutOfProcess
  End Enum

  Public Class EngineOptions

    Friend Property RenderingMode As RenderingMode
    Friend Property LicenseKey As String
    Friend Property GpuDisabled As Boolean
    Friend Property WebSecurityDisabled As Boolean
    Friend Property UserDataDirectory As String
    Friend Property ChromiumDirectory As String
    Friend Property CrashDumpDirectory As String
    Friend Property ChromiumSwitches As List(Of String)

    Public Class Builder
      Public Property RenderingMode As RenderingMode = RenderingMode.OutOfProcess
      Public Property LicenseKey As String = String.Empty
      Public Property GpuDisabled As Boolean = False
      Public Property WebSecurityDisabled As Boolean = False
      Public Property UserDataDirectory As String = String.Empty
      Public Property ChromiumDirectory As String = String.Empty
      Public Property CrashDumpDirectory As String = String.Empty
      Public ReadOnly Property ChromiumSwitches As New List(Of String)

      Public Function Build() As EngineOptions
        Return New EngineOptions With {.RenderingMode = RenderingMode, .LicenseKey = LicenseKey, .GpuDisabled = GpuDisabled, .WebSecurityDisabled = WebSecurityDisabled,
          .UserDataDirectory = UserDataDirectory, .ChromiumDirectory = ChromiumDirectory, .CrashDumpDirectory = CrashDumpDirectory, .ChromiumSwitches = New List(Of String)(ChromiumSwitches)}
      End Function
    End Class

  End Class

  Public Interface IEngine
    Inherits IDisposable
    ReadOnly Property Profiles As Profiles
    Function CreateBrowser() As IBrowser
  End Interface

  Public NotInheritable Class EngineFactory

    Private Sub New()
    End Sub

    Public Shared Function Create(pOptions As EngineOptions) As IEngine
      Return New ChromiumEngine(pOptions)
    End Function

  End Class

  Public Class Profiles
    Public ReadOnly Property [Default] As New Profile
  End Class

  Public Class Profile
    Public ReadOnly Property Network As New Network
    Public ReadOnly Property CookieStore As New CookieStore
    Public ReadOnly Property Proxy As New Proxy
  End Class

  ''' <summary>Runs this machine's Chromium with the engine's options, once for all its browsers.</summary>
  Friend Class ChromiumEngine
    Implements IEngine

    Private ReadOnly Options As EngineOptions
    Private Chromium As Diagnostics.Process = Nothing
    Private DataDirectory As String = Nothing
    Private Port As Integer = 0

    Friend Sub New(pOptions As EngineOptions)
      Options = pOptions
    End Sub

    Public ReadOnly Property Profiles As New Profiles Implements IEngine.Profiles

    Public Function CreateBrowser() As IBrowser Implements IEngine.CreateBrowser
      Return New ChromiumBrowser(Me)
    End Function

    ''' <summary>A new page of the engine's Chromium, which is started on the first call.</summary>
    Friend Function OpenPage() As DevToolsPage
      SyncLock Me
        If Chromium Is Nothing Then Start()
      End SyncLock
      Return New DevToolsPage(Port)
    End Function

    ''' <summary>
    ''' Starts Chromium headless on a blank page with a fresh user data folder and waits until it
    ''' names its remote-debugging port in the file DevToolsActivePort of that folder.
    ''' </summary>
    Private Sub Start()
      ' The server passes Windows-style paths; they name the same folders that MONO_IOMAP maps.
      DataDirectory = If(String.IsNullOrEmpty(Options.UserDataDirectory), Path.Combine(Path.GetTempPath(), "chromium_" & Guid.NewGuid().ToString("N")), Options.UserDataDirectory.Replace("\"c, "/"c))
      Directory.CreateDirectory(DataDirectory)
      Dim lPortFile As String = Path.Combine(DataDirectory, "DevToolsActivePort")
      File.Delete(lPortFile)
      ' Chromium refuses to start as root (as under CI) unless its sandbox is off; the network may
      ' be closed, so it fetches nothing of its own.
      Dim lSwitches As New List(Of String) From {"--headless", "--no-sandbox", "--hide-scrollbars", "--disable-background-networking", "--disable-component-update", "--disable-sync", "--no-first-run",
        "--remote-debugging-port=0", "--user-data-dir=" & DataDirectory}
      If Options.GpuDisabled Then lSwitches.Add("--disable-gpu")
      If Options.WebSecurityDisabled Then lSwitches.Add("--disable-web-security")
      With Profiles.Default
        If Not String.IsNullOrEmpty(.Network.AcceptLanguage) Then lSwitches.Add("--accept-lang=" & .Network.AcceptLanguage)
        If .Proxy.Settings IsNot Nothing Then
          lSwitches.Add("--proxy-server=" & .Proxy.Settings.ProxyRules)
          If Not String.IsNullOrEmpty(.Proxy.Settings.ExceptionsList) Then lSwitches.Add("--proxy-bypass-list=" & .Proxy.Settings.ExceptionsList)
        End If
      End With
      lSwitches.AddRange(Options.ChromiumSwitches)
      lSwitches.Add("about:blank")

      Dim lStartInfo As New Diagnostics.ProcessStartInfo("chromium", String.Join(" ", lSwitches.Select(Function(s) """" & s.Replace("""", "\""") & """"))) With {
        .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .CreateNoWindow = True}
      Logging.LoggerProvider.Instance.Write("chromium " & lStartInfo.Arguments)
      Chromium = Diagnostics.Process.Start(lStartInfo)
      AddHandler Chromium.OutputDataReceived, Sub(pSender, pArguments) Logging.LoggerProvider.Instance.Write(pArguments.Data)
      AddHandler Chromium.ErrorDataReceived, Sub(pSender, pArguments) Logging.LoggerProvider.Instance.Write(pArguments.Data)
      Chromium.BeginOutputReadLine()
      Chromium.BeginErrorReadLine()
      Dim lDeadline As DateTime = DateTime.UtcNow.AddSeconds(30)
      Do Until File.Exists(lPortFile) AndAlso Integer.TryParse(File.ReadAllLines(lPortFile).FirstOrDefault(), Port) AndAlso Port > 0
        If Chromium.HasExited OrElse DateTime.UtcNow > lDeadline Then Throw New InvalidOperationException("Chromium did not open its remote-debugging port.")
        Threading.Thread.Sleep(50)
      Loop
    End Sub

    ''' <summary>Ends Chromium with all its pages; a user data folder of its own is deleted.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
      SyncLock Me
        If Chromium Is Nothing Then Return
        If Not Chromium.HasExited Then Chromium.Kill()
        Chromium.WaitForExit(10000)
        Chromium.Dispose()
        Chromium = Nothing
        If String.IsNullOrEmpty(Options.UserDataDirectory) Then Directory.Delete(DataDirectory, True)
      End SyncLock
    End Sub

  End Class

End Namespace

Namespace DotNetBrowser.Net.Proxy

  Public Class CustomProxySettings

    ''' <summary>Proxy rules ("host:port" or "scheme=host:port;...") and the hosts that bypass them.</summary>
    Public Sub New(pProxyRules As String, pExceptionsList As String)
      ProxyRules = pProxyRules
      ExceptionsList = pExceptionsList
    End Sub

    Public ReadOnly Property ProxyRules As String
    Public ReadOnly Property ExceptionsList As String
  End Class

  Public Class Proxy
    Public Property Settings As CustomProxySettings = Nothing
  End Class

End Namespace

Namespace DotNetBrowser.Cookies

  Public Class Cookie

    Public Property Name As String
    Public Property Value As String
    Public Property DomainName As String
    Public Property Path As String
    Public Property Secure As Boolean
    Public Property HttpOnly As Boolean
    Public Property ExpirationTime As DateTime?

    Public Class Builder

      Private ReadOnly DomainName As String

      Public Sub New(pDomainName As String)
        DomainName = pDomainName
      End Sub

      Public Property Name As String
      Public Property Value As String
      Public Property Path As String = "/"
      Public Property Secure As Boolean
      Public Property HttpOnly As Boolean
      Public Property ExpirationTime As DateTime?

      Public Function Build() As Cookie
        Return New Cookie With {.Name = Name, .Value = Value, .DomainName = DomainName, .Path = Path, .Secure = Secure, .HttpOnly = HttpOnly, .ExpirationTime = ExpirationTime}
      End Function
    End Class

  End Class

  ''' <summary>The engine's cookies, one per domain, path and name.</summary>
  Public Class CookieStore

    Private ReadOnly Cookies As New List(Of Cookie)

    Public Function GetAllCookies() As Task(Of IEnumerable(Of Cookie))
      SyncLock Cookies
        Return Task.FromResult(Of IEnumerable(Of Cookie))(Cookies.ToArray())
      End SyncLock
    End Function

    Public Function SetCookie(pCookie As Cookie) As Task(Of Boolean)
      SyncLock Cookies
        Cookies.RemoveAll(Function(c) c.DomainName = pCookie.DomainName AndAlso c.Path = pCookie.Path AndAlso c.Name = pCookie.Name)
        Cookies.Add(pCookie)
      End SyncLock
      Return Task.FromResult(True)
    End Function

    Public Sub Flush()
    End Sub

  End Class

End Namespace
