' Wraps a DotNetBrowser Chromium engine as the server's WebBrowser implementation, compiled only
' for .NET Framework 4.6.1 or later and .NET Core. Each instance starts its own engine under a
' lock shared by all instances, with user data and crash dump directories keyed by a per-instance
' GUID. Network handlers merge extra headers, answer authentication with the instance's Windows
' credentials and count pending requests. CreateView reapplies recorded cookies and resets the
' counter before handing a sized browser to a DotNetBrowserWebBrowserView, and callers poll
' HasCompletedRequests until traffic has gone quiet. Dispose shuts the engine down and deletes the
' user data directory.
#If (NETFRAMEWORK >= 461 OrElse NETCOREAPP) Then

Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Threading
Imports DotNetBrowser.Engine
Imports DotNetBrowser.Net.Proxy
Imports DotNetBrowser.Events
Imports QuabeTor.Server.Runtime
Imports DotNetBrowser.Net.Handlers
Imports DotNetBrowser.Net
Imports DotNetBrowser.Handlers
Imports System.IO
Imports DotNetBrowser.Browser.Handlers
Imports DotNetBrowser.Browser
Imports System.Threading.Tasks
Imports QuabeTor.Server.Execution
Imports DotNetBrowser.Geometry
Imports QuabeTor.Server.Io

Namespace Web

  ''' <summary>
  ''' Allows to manage a web browser.
  ''' </summary>
  Partial Friend Class DotNetBrowserWebBrowser
    Inherits WebBrowser

#Region "Constants"

#End Region

#Region "Attributes"

    ''' <summary>
    ''' Shared by every instance, so engine creation in StartEngine runs for one browser at a time
    ''' across the process.
    ''' </summary>
    Private Shared _Lock As New Lockable
    ''' <summary>
    ''' Makes the user data and crash dump paths unique per instance, which GetChromiumProcessIds
    ''' also relies on to find this engine's processes.
    ''' </summary>
    Private _Id As Guid = Guid.NewGuid
    Private _Engine As IEngine = Nothing
    Private _Credentials As Credentials = Nothing
    Private _IsDisposed As Boolean = False
    ''' <summary>
    ''' Cookies set through SetCookie, kept so ResetCookies can restore their values before each new
    ''' view.
    ''' </summary>
    Private _AppliedCookies As New List(Of WebBrowserCookie)
    Private _PendingRequestsLock As New Lockable
    ''' <summary>
    ''' Holds Integer.MinValue until a constructor or CreateView sets it to zero; it is meant to be
    ''' read only under PendingRequestsLock.
    ''' </summary>
    Private _PendingRequests As Integer = Integer.MinValue
    ''' <summary>
    ''' MinValue means no request has completed yet, so the silence check in HasCompletedRequests
    ''' passes at once while the counter is zero.
    ''' </summary>
    Private _LastRequestCompletionDateTimeUtc As DateTime = DateTime.MinValue

#End Region

#Region "Properties"

    Private ReadOnly Property Id As Guid
      Get
        Return _Id
      End Get
    End Property

    Private Shared ReadOnly Property Lock As Lockable
      Get
        Return _Lock
      End Get
    End Property

    Private Property Engine As IEngine
      Get
        Return _Engine
      End Get
      Set(value As IEngine)
        _Engine = value
      End Set
    End Property

    Private ReadOnly Property Credentials As Credentials
      Get
        Return _Credentials
      End Get
    End Property

    Private Property IsDisposed As Boolean
      Get
        Return _IsDisposed
      End Get
      Set(value As Boolean)
        _IsDisposed = value
      End Set
    End Property

    Private ReadOnly Property AppliedCookies As List(Of WebBrowserCookie)
      Get
        Return _AppliedCookies
      End Get
    End Property

    Private ReadOnly Property UserDataDirectoryPath As String
      Get
        Return $"{RuntimeContext.TemporaryDataDirectoryPath}\userdata_{Id.ToString}"
      End Get
    End Property

    Private Shared ReadOnly Property ChromiumExecutableDirectoryPath As String
      Get
        ' Not keyed by Id, so every instance points its engine at the same Chromium binaries
        ' directory.
        Return $"{RuntimeContext.TemporaryDataDirectoryPath}\chromium"
      End Get
    End Property

    Private ReadOnly Property ChromiumCrashDumpDirectoryPath As String
      Get
        Return $"{RuntimeContext.TemporaryDataDirectoryPath}\chromium_crashdump_{Id.ToString}"
      End Get
    End Property

    Private ReadOnly Property PendingRequestsLock As Lockable
      Get
        Return _PendingRequestsLock
      End Get
    End Property

    Private Property PendingRequests As Integer
      Get
        Return _PendingRequests
      End Get
      Set(value As Integer)
        _PendingRequests = value
      End Set
    End Property

    Private Property LastRequestCompletionDateTimeUtc As DateTime
      Get
        Return _LastRequestCompletionDateTimeUtc
      End Get
      Set(value As DateTime)
        _LastRequestCompletionDateTimeUtc = value
      End Set
    End Property

#End Region

#Region "Constructors"

    Friend Sub New()

      ' StartEngine has already run inside the chained constructor when the counter is zeroed on
      ' the next line.
      Me.New(ServerConfiguration.Read.Credentials)

      ' Only this constructor zeroes the counter here; the overload taking credentials leaves it
      ' at its initial value until CreateView runs.
      PendingRequests = 0

    End Sub

    Friend Sub New(pCredentials As Credentials)

      MyBase.New()

      ' The check runs before the engine starts, so a non-Windows credential fails without
      ' creating any Chromium process.
      If (pCredentials.Type <> Credentials.CredentialsType.Windows) Then
        Throw New Exception($"Only windows credentials may be provided to instantiate the web browser.")
      End If

      _Credentials = pCredentials

      ' Credentials must be stored first because the authenticate handler set up in StartEngine
      ' reads them on every challenge.
      StartEngine()

    End Sub

#End Region

#Region "Methods"

#Region "Create view"

    ''' <summary>
    ''' Returns a view over a fresh browser of the shared engine; cookie and counter state belong to
    ''' the engine, so they are reset here before the browser exists.
    ''' </summary>
    Friend Overrides Function CreateView(pWidth As Integer, pHeight As Integer, pZoomFactor As Decimal, pInjectedJavaScriptCode As String) As WebBrowserView

      'Reset cookies
      ResetCookies()

      'Reset network counters
      PendingRequests = 0

      ' Applies to the engine's default profile, so the Accept-Language of the current task's
      ' culture affects every browser of this engine.
      Engine.Profiles.Default.Network.AcceptLanguage = TaskExecutionContext.ApplicableCulture.Name

      'Create browser and view
      Dim lBrowser As IBrowser = Me.Engine.CreateBrowser
      With lBrowser
        ' The pixel size is scaled by the zoom factor; for example 1024 x 768 at 1.5 gives 1536 x
        ' 1152. Convert.ToUInt32 rounds the Decimal product and throws for negative results.
        .Size = New Size(Convert.ToUInt32(pWidth * pZoomFactor), Convert.ToUInt32(pHeight * pZoomFactor))
        ' Either the caller's script or a script setting a printing flag on window is injected;
        ' the handler waits for the script to finish in each frame.
        If (pInjectedJavaScriptCode <> String.Empty) Then
          .InjectJsHandler = New Handler(Of InjectJsParameters)(Sub(pArguments) CType(pArguments.Frame.ExecuteJavaScript(pInjectedJavaScriptCode, False), System.Threading.Tasks.Task).Wait())
        Else
          .InjectJsHandler = New Handler(Of InjectJsParameters)(Sub(pArguments) CType(pArguments.Frame.ExecuteJavaScript("window.quabeTorPrinting = true;", False), System.Threading.Tasks.Task).Wait())
        End If
      End With
      ' Image loading is forced on for every view regardless of profile defaults.
      lBrowser.Settings.ImagesEnabled = True
      lBrowser.Settings.AllowRunningInsecureContent = True
      lBrowser.Settings.AllowLoadingImagesAutomatically = True

      'Create and return result
      Return New DotNetBrowserWebBrowserView(lBrowser, Me, pZoomFactor)

    End Function

#End Region

#Region "HasCookie"

    ''' <summary>
    ''' Matches on name only, across all domains and paths, and blocks on the asynchronous cookie
    ''' store call via Result.
    ''' </summary>
    Friend Overrides Function HasCookie(pName As String) As Boolean
      For Each lCookie In Engine.Profiles.Default.CookieStore.GetAllCookies.Result
        If (lCookie.Name = pName) Then
          Return True
        End If
      Next
      Return False
    End Function

#End Region

#Region "SetCookie"

    ''' <summary>
    ''' Writes a session cookie into the default profile and records it so later views can get it
    ''' back.
    ''' </summary>
    Friend Overrides Sub SetCookie(pCookie As WebBrowserCookie)

      'Set cookie
      Dim lBuilder = New DotNetBrowser.Cookies.Cookie.Builder(pCookie.DomainName)
      With lBuilder
        .Name = pCookie.Name
        .Value = pCookie.Value
        .Path = "/" '/!\ DO NOT CHANGE
        .Secure = pCookie.IsSecure
        .HttpOnly = False
        ' No expiration time, so the cookie is a session cookie held by the engine.
        .ExpirationTime = Nothing
        Engine.Profiles.Default.CookieStore.SetCookie(.Build)
      End With
      ' Flush pushes the new cookie to the store before the call returns, so a page loaded right
      ' after sees it.
      Engine.Profiles.Default.CookieStore.Flush()
      lBuilder = Nothing

      'Log new cookie in case of a cookie reset will be triggered
      If (AppliedCookies.Contains(pCookie) = False) Then
        ' List.Contains uses the cookie's equality, so re-setting the same cookie, as ResetCookies
        ' does, adds no duplicate entry.
        AppliedCookies.Add(pCookie)
      End If

    End Sub

#End Region

#Region "ResetCookies"

    ''' <summary>
    ''' Re-sets each recorded cookie with its recorded value; cookies a page created itself are left
    ''' as they are, and the list does not grow during the loop.
    ''' </summary>
    Private Sub ResetCookies()
      For Each lCookie In Me.AppliedCookies
        SetCookie(lCookie)
      Next
    End Sub

#End Region

#Region "StartEngine"

    ''' <summary>
    ''' Builds and configures the engine; called once per instance from the constructor and holds
    ''' the shared lock throughout, including process registration.
    ''' </summary>
    Private Sub StartEngine()

      Dim lEngineOptions As EngineOptions = Nothing
      Dim lProxySettingsValue As String() = Nothing

      ' The lock keeps the build, handler wiring and process scan of one instance from
      ' interleaving with another instance's start.
      Using Lock.CreateLock
        'Create a new engine
        With New EngineOptions.Builder With {
          .RenderingMode = RenderingMode.OutOfProcess,
          .LicenseKey = "<DOTNETBROWSER_LICENSE_KEY>",
          .GpuDisabled = True,
          .WebSecurityDisabled = True,
          .UserDataDirectory = UserDataDirectoryPath,
          .ChromiumDirectory = ChromiumExecutableDirectoryPath,
          .CrashDumpDirectory = ChromiumCrashDumpDirectoryPath
        }
          ' Passed straight to the Chromium command line along with the builder options above.
          .ChromiumSwitches.Add("--do-not-de-elevate")
          lEngineOptions = .Build()
        End With
        ' Out-of-process rendering means Chromium runs as separate processes, which is why their
        ' IDs are collected and registered below.
        Engine = EngineFactory.Create(lEngineOptions)

        'Allow to join the same kerberos cache as the main account
        Engine.Profiles.Default.Network.HttpAuthPreferences.ServerWhiteList = "_"

        'Proxy configuration from an INI file
        If (File.Exists($"{RuntimeContext.DataDirectoryPath}\ProxyConfiguration.ini")) Then
          ' The first line of the INI file is used as the first proxy argument and the second line
          ' as the second; a file with fewer than two lines throws IndexOutOfRangeException.
          lProxySettingsValue = File.ReadAllLines($"{RuntimeContext.DataDirectoryPath}\ProxyConfiguration.ini")
          Engine.Profiles.Default.Proxy.Settings = New CustomProxySettings(lProxySettingsValue(0), lProxySettingsValue(1))
        End If

        ' Each authentication challenge is answered with the stored Windows user name and
        ' plain-text password, whatever the requesting server.
        Engine.Profiles.Default.Network.AuthenticateHandler = New Handler(Of AuthenticateParameters, AuthenticateResponse)(Function(pParameters) AuthenticateResponse.Continue(Me.Credentials.Username, Credentials.Password.PlainText))
        ' Certificate checks keep Chromium's own verification result.
        Engine.Profiles.Default.Network.VerifyCertificateHandler = New Handler(Of VerifyCertificateParameters, VerifyCertificateResponse)(Function(pParameters) VerifyCertificateResponse.Default())
        ' Runs for every HTTP transaction: headers from the page are kept as is, and each header
        ' from HeaderProvider is appended only when no header of that name is already present.
        Engine.Profiles.Default.Network.StartTransactionHandler = New Handler(Of StartTransactionParameters, StartTransactionResponse)(Function(pParams As StartTransactionParameters)
                                                                                                                                         'Override specific headers
                                                                                                                                         Dim lResultantHeaders As New List(Of HttpHeader)
                                                                                                                                         ' Copying first gives browser-produced headers
                                                                                                                                         ' precedence over provided ones with the same name.
                                                                                                                                         For Each lInnerHeader In pParams.Headers
                                                                                                                                           lResultantHeaders.Add(CType(lInnerHeader, HttpHeader)) 'Preserve all headers originating from the WebBrowserView rendering process
                                                                                                                                         Next
                                                                                                                                         If (HeaderProvider IsNot Nothing) Then
                                                                                                                                           For Each lHeader In HeaderProvider.Invoke
                                                                                                                                             ' For example, if the page already sends User-Agent,
                                                                                                                                             ' a provided User-Agent is dropped while a provided
                                                                                                                                             ' custom header is added.
                                                                                                                                             If (lResultantHeaders.Select(Function(qHeader) qHeader).Where(Function(qHeader) qHeader.Name = lHeader.Name).Count = 0) Then 'Take the provided header because not rendered as a browser header
                                                                                                                                               lResultantHeaders.Add(New HttpHeader(lHeader.Name, lHeader.Value))
                                                                                                                                             End If
                                                                                                                                           Next
                                                                                                                                         End If
                                                                                                                                         ' The full merged list replaces the request's
                                                                                                                                         ' headers.
                                                                                                                                         Return StartTransactionResponse.OverrideHeaders(lResultantHeaders)
                                                                                                                                       End Function)

        'Manage pending requests
        Engine.Profiles.Default.Network.SendUrlRequestHandler = New Handler(Of SendUrlRequestParameters, SendUrlRequestResponse)(Function(pParameters)
                                                                                                                                    ' Counts every outgoing request whose URL is not
                                                                                                                                    ' ignored; the matching decrements are in the
                                                                                                                                    ' redirect and destroy handlers below, all under the
                                                                                                                                    ' same lock.
                                                                                                                                    If (Me.IsRequestUrlToIgnore(pParameters.UrlRequest.Url) = False) Then
                                                                                                                                      Using PendingRequestsLock.CreateLock
                                                                                                                                        Me.PendingRequests += 1
                                                                                                                                      End Using
                                                                                                                                    End If
                                                                                                                                    ' The counting handler never blocks or alters the
                                                                                                                                    ' request itself.
                                                                                                                                    Return SendUrlRequestResponse.Continue
                                                                                                                                  End Function)
        ' A redirect closes the counted request and records a completion time, so the silence
        ' period restarts from each redirect.
        AddHandler Engine.Profiles.Default.Network.RedirectResponseCodeReceived, Sub(pSender, pArgs)
                                                                                   If (Me.IsRequestUrlToIgnore(pArgs.UrlRequest.Url) = False) Then
                                                                                     Using PendingRequestsLock.CreateLock
                                                                                       Me.PendingRequests -= 1
                                                                                       Me.LastRequestCompletionDateTimeUtc = DateTime.UtcNow
                                                                                     End Using
                                                                                   End If
                                                                                 End Sub
        ' Decrements once per destroyed request and stamps the completion time that
        ' HasCompletedRequests measures the silence period from.
        AddHandler Engine.Profiles.Default.Network.RequestDestroyed, Sub(pSender, pArgs)
                                                                       If (Me.IsRequestUrlToIgnore(pArgs.UrlRequest.Url) = False) Then
                                                                         Using PendingRequestsLock.CreateLock
                                                                           Me.PendingRequests -= 1
                                                                           Me.LastRequestCompletionDateTimeUtc = DateTime.UtcNow
                                                                         End Using
                                                                       End If
                                                                     End Sub

        'Register all chromium child processes (GPU, etc)
        If (TaskExecutionContext.Current IsNot Nothing) Then
          With TaskExecutionContext.Current
            ' Only runs when a task context exists; the scan happens right after engine creation
            ' so the Chromium processes already started can be tied to the current task.
            For Each lChromiumProcessId In GetChromiumProcessIds()
              .RegisterExternalProcessId(lChromiumProcessId)
            Next
          End With
        End If

      End Using

    End Sub

#End Region

#Region "GetChromiumPrcessIds"

    ''' <summary>
    ''' Finds this engine's Chromium processes by querying WMI Win32_Process and keeping those named
    ''' chromium.exe whose command line contains this instance's user data path.
    ''' </summary>
    Private Function GetChromiumProcessIds() As Integer()

      Dim lPid As Integer = Integer.MinValue
      Dim lProcessName As String = String.Empty
      Dim lCommandLine As String = String.Empty
      Dim lResult As New List(Of Integer)

      ' The class, the collection and each object are disposed as the loop goes, releasing the WMI
      ' handles per process.
      Using lProcessClass As New Management.ManagementClass("Win32_Process")
        Using lInstances As Management.ManagementObjectCollection = lProcessClass.GetInstances
          For Each lProcess As Management.ManagementObject In lInstances
            Using lProcess
              ' Name and CommandLine can come back as Nothing, so both are null-checked before
              ' comparing.
              lPid = CInt(lProcess.GetPropertyValue("ProcessId"))
              lProcessName = CStr(lProcess.GetPropertyValue("Name"))
              lCommandLine = CStr(lProcess.GetPropertyValue("CommandLine"))

              'CLP-3586
              'In some circumstances, lProcessName and lCommandLine can be nothing
              If (lProcessName IsNot Nothing AndAlso lCommandLine IsNot Nothing AndAlso lProcessName = "chromium.exe" AndAlso lCommandLine.Contains(UserDataDirectoryPath)) Then
                ' The GUID in the user data path keeps processes of other instances out of the
                ' result.
                lResult.Add(lPid)
              End If
            End Using
          Next
        End Using
      End Using

      ' Returns an empty array when no process matches.
      Return lResult.ToArray

    End Function

#End Region

#Region "HasCompletedRequests"

    ''' <summary>
    ''' True only when no counted request is open and at least pSilencePeriod has passed since the
    ''' last completion; for example, with zero pending, a completion 300 ms ago and a 500 ms
    ''' period, it returns False.
    ''' </summary>
    Friend Overrides Function HasCompletedRequests(pSilencePeriod As TimeSpan) As Boolean
      Using PendingRequestsLock.CreateLock
        ' Any open request, or a counter that was never reset from its initial value, counts as
        ' still busy.
        If (Me.PendingRequests <> 0) Then
          Return False
        End If
        ' While LastRequestCompletionDateTimeUtc is still MinValue the elapsed time is huge, so
        ' this check passes.
        If (DateTime.UtcNow.Subtract(Me.LastRequestCompletionDateTimeUtc) < pSilencePeriod) Then
          Return False
        End If
        Return True
      End Using
    End Function

#End Region

#Region "Dispose"

    ''' <summary>
    ''' Only the first call does any work; later calls see the flag and return.
    ''' </summary>
    Friend Overrides Sub Dispose()
      If (IsDisposed = False) Then
        IsDisposed = True
        ' The engine is disposed before its user data directory is deleted, because Chromium holds
        ' files in it while running.
        Engine.Dispose()

        ' Only the user data directory is removed here; the shared Chromium directory stays for
        ' other instances.
        IoSupporter.DeleteDirectory(UserDataDirectoryPath)

      End If
    End Sub

#End Region

#End Region

  End Class

End Namespace

#End If
