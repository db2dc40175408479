' Stand-in for the embedded Chromium library that the server's web content extraction calls (not
' served). The work is handed on to this machine's Chromium (Debian package chromium, run as
' "chromium --headless" from the PATH): loading a page reads its DOM with --dump-dom, a picture is
' taken with --screenshot. Each call is one run of Chromium with the engine's options (user data
' folder, proxy, accepted language, switches); the licence key is kept and not checked. What a
' one-shot run cannot do is not done: running JavaScript in a loaded page throws
' NotSupportedException, the injected-script, authentication, certificate and header handlers are
' kept but not called, and cookies are kept in the engine's store but not sent.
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

  ''' <summary>Runs this machine's Chromium once per call with the engine's options.</summary>
  Friend Class ChromiumEngine
    Implements IEngine

    Private ReadOnly Options As EngineOptions

    Friend Sub New(pOptions As EngineOptions)
      Options = pOptions
    End Sub

    Public ReadOnly Property Profiles As New Profiles Implements IEngine.Profiles

    Public Function CreateBrowser() As IBrowser Implements IEngine.CreateBrowser
      Return New ChromiumBrowser(Me)
    End Function

    ''' <summary>
    ''' Runs Chromium headless on the URL with the given extra switches and returns what it wrote to
    ''' its output; a run past the timeout is ended and throws TimeoutException.
    ''' </summary>
    Friend Function Run(pUrl As String, pSwitches As IEnumerable(Of String), pTimeout As TimeSpan) As String
      ' Chromium refuses to start as root (as under CI) unless its sandbox is off.
      Dim lSwitches As New List(Of String) From {"--headless", "--no-sandbox", "--hide-scrollbars"}
      ' The server passes Windows-style paths; they name the same folders that MONO_IOMAP maps.
      If Not String.IsNullOrEmpty(Options.UserDataDirectory) Then lSwitches.Add("--user-data-dir=" & Options.UserDataDirectory.Replace("\"c, "/"c))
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
      lSwitches.AddRange(pSwitches)
      lSwitches.Add(pUrl)

      Dim lStartInfo As New Diagnostics.ProcessStartInfo("chromium", String.Join(" ", lSwitches.Select(Function(s) """" & s.Replace("""", "\""") & """"))) With {
        .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .CreateNoWindow = True}
      Logging.LoggerProvider.Instance.Write("chromium " & lStartInfo.Arguments)
      Using lProcess As Diagnostics.Process = Diagnostics.Process.Start(lStartInfo)
        Dim lOutput As Task(Of String) = lProcess.StandardOutput.ReadToEndAsync()
        Dim lError As Task(Of String) = lProcess.StandardError.ReadToEndAsync()
        If Not lProcess.WaitForExit(CInt(Math.Min(pTimeout.TotalMilliseconds, Integer.MaxValue))) Then
          lProcess.Kill()
          Throw New TimeoutException("Chromium did not finish '" & pUrl & "' within " & pTimeout.ToString() & ".")
        End If
        lProcess.WaitForExit()
        Logging.LoggerProvider.Instance.Write(lError.Result)
        Return lOutput.Result
      End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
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
