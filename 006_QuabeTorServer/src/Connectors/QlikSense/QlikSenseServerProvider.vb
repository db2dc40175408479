' Connects to Qlik Sense servers and keeps one session cookie per server, proxy path, credential
' type and user, so that later calls can reuse a session instead of logging in again. GetApps and
' ConnectToApp both get their connection from GetLocation. GetLocation first tries the cached
' cookie, falls back to an NTLM login when that session is no longer alive, and stores whatever
' cookie the connection ends up with. All cookie lookups and logins run under the shared
' LocationLock. GetApps calls GetLocation while it already holds that lock, which works because
' SyncLock is re-entrant for the same thread.
Imports Qlik.Engine
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Threading
Imports QuabeTor.Server.Web

Namespace Connectors.QlikSense

  Friend Class QlikSenseServerProvider

    ''' <summary>
    ''' Every message is written as a debug entry through this writer.
    ''' </summary>
    Private Shared ReadOnly Property LogWriter As New RawLogWriter("QlikSenseServerProvider")

    ''' <summary>
    ''' Shared by every caller in the process, so only one login or session check runs at a time.
    ''' </summary>
    Private Shared ReadOnly Property LocationLock As New Lockable
    ''' <summary>
    ''' Maps the key from GetLocationHash to the full "name=value" session cookie last seen for that
    ''' key.
    ''' </summary>
    Private Shared ReadOnly Property CachedSessionCookiesByHash As New ConcurrentDictionary(Of String, String)

    ''' <summary>
    ''' Returns a live connection or throws, and it never returns a connection that failed its
    ''' IsAlive check.
    ''' </summary>
    Private Shared Function GetLocation(ByVal pHost As String, ByVal pPort As Short, ByVal pProtocol As WebProtocol, ByVal pVirtualProxyPath As String, ByVal pCredentials As Persistency.Entities.Credentials) As Qlik.Engine.Location
      Dim sLocationHash As String = String.Empty
      Dim Location As Qlik.Engine.Location = Nothing
      Dim Cookie As String = String.Empty

      SyncLock LocationLock
        'make sure users don't overlap with authentication.
        'this can cause an infinite loop with the Qlik API which causes long runtimes and potential for odd exceptions.

        LogWriter.WriteDebug($"Requesting session to Qlik Sense Server '{pHost}/{pVirtualProxyPath}' as user '{pCredentials.Username}'.")

        Location = Qlik.Engine.Location.FromUri($"{WebSupporter.GetUriScheme(pProtocol)}://{pHost}:{pPort.ToString}")
        ' An empty proxy path is passed to the Qlik API as Nothing rather than as an empty string.
        Location.VirtualProxyPath = If(pVirtualProxyPath = String.Empty, Nothing, pVirtualProxyPath)
        sLocationHash = GetLocationHash(pHost, pPort, pProtocol, pVirtualProxyPath, pCredentials)

        If CachedSessionCookiesByHash.ContainsKey(sLocationHash) Then
          Cookie = CachedSessionCookiesByHash.Item(sLocationHash)

          LogWriter.WriteDebug($"Trying to re-use existing session for Qlik Sense Server '{pHost}/{pVirtualProxyPath}' as user '{pCredentials.Username}'.")

          ' The cookie is split at the first "=" into name and value, e.g. "Name=abc123" gives
          ' name "Name" and value "abc123".
          Location.AsExistingSessionViaProxy(Cookie.Split({"="c}, 2).Last, Cookie.Split({"="c}, 2).First)

          ' A cached cookie can belong to a session the server has already ended, so the
          ' connection falls back to a fresh NTLM login with the same credentials.
          If Not Location.IsAlive Then
            Location.AsNtlmUserViaProxy(New System.Net.NetworkCredential(pCredentials.Username, pCredentials.Password.PlainText))

            If Not Location.IsAlive Then
              Throw New Exception($"A Qlik Sense Server session for host '{pHost}/{pVirtualProxyPath} as user '{pCredentials.Username}' could not be established.")
            End If
          End If

          ' The cache is overwritten on every call, so after a fallback login the stale cookie is
          ' replaced by the new one.
          CachedSessionCookiesByHash.Item(sLocationHash) = Location.SessionCookie

          ' Comparing against the cookie read from the cache shows whether the old session
          ' survived or a new one was issued.
          If Location.SessionCookie = Cookie Then
            LogWriter.WriteDebug($"Reusing existing session for Qlik Sense Server '{pHost}/{pVirtualProxyPath}' as user '{pCredentials.Username}'.")
          Else
            LogWriter.WriteDebug($"Received new session for Qlik Sense Server '{pHost}/{pVirtualProxyPath}' as user '{pCredentials.Username}'.")
          End If

          Return Location

        Else
          LogWriter.WriteDebug($"Establishing new session for Qlik Sense Server '{pHost}/{pVirtualProxyPath}' as user '{pCredentials.Username}'.")

          Location.AsNtlmUserViaProxy(New System.Net.NetworkCredential(pCredentials.Username, pCredentials.Password.PlainText))

          If Not Location.IsAlive Then
            Throw New Exception($"A Qlik Sense Server session for host '{pHost}/{pVirtualProxyPath} as user '{pCredentials.Username}' could not be established.")
          End If

          CachedSessionCookiesByHash.Item(sLocationHash) = Location.SessionCookie

          LogWriter.WriteDebug($"Received new session for Qlik Sense Server '{pHost}/{pVirtualProxyPath}' as user '{pCredentials.Username}'.")

          Return Location
        End If

      End SyncLock
    End Function

    ''' <summary>
    ''' Builds the cache key by joining the fields with "☼". Host, proxy path and user name are
    ''' lowercased, so the key ignores their case. For example, host "QS01", port 443, proxy "Hub"
    ''' and user "Svc" give "qs01☼443☼&lt;scheme&gt;☼hub☼&lt;type&gt;☼svc". The password is not part
    ''' of the key, so a changed password still finds the old cookie.
    ''' </summary>
    Private Shared Function GetLocationHash(ByVal pHost As String, ByVal pPort As Short, ByVal pProtocol As WebProtocol, ByVal pVirtualProxyPath As String, ByVal pCredentials As Persistency.Entities.Credentials) As String
      Dim Hash As New Text.StringBuilder

      Hash.Append(pHost.ToLower)
      Hash.Append("☼" & pPort.ToString)
      Hash.Append("☼" & WebSupporter.GetUriScheme(pProtocol))
      Hash.Append("☼" & pVirtualProxyPath.ToLower)
      Hash.Append("☼" & pCredentials.Type.ToString & "☼" & pCredentials.Username.ToLower)

      Return Hash.ToString
    End Function

    ''' <summary>
    ''' When no custom credentials are given, the process-wide runtime credentials are used. The
    ''' connection is disposed once the list has been built.
    ''' </summary>
    Friend Shared Function GetApps(ByVal pHost As String, ByVal pPort As Short, ByVal pProtocol As WebProtocol, ByVal pVirtualProxyPath As String, ByVal pCustomCredentials As Persistency.Entities.Credentials) As IEnumerable(Of QlikSenseAppReference)
      Dim Apps As New List(Of QlikSenseAppReference)

      SyncLock LocationLock
        Using Location As Qlik.Engine.Location = GetLocation(pHost, pPort, pProtocol, pVirtualProxyPath, If(pCustomCredentials Is Nothing, RuntimeContext.Credentials, pCustomCredentials))
          Dim Task = Location.GetAppIdentifiersAsync

          ' Blocks for at most two minutes. After that the pending request is abandoned and the
          ' call fails.
          If Not Task.Wait(TimeSpan.FromMinutes(2)) Then
            Throw New Exception("A timeout occurred when trying to get a list of available app identifiers.")
          End If

          For Each AppId In Task.Result
            Apps.Add(New QlikSenseAppReference(AppId.AppId, AppId.Title, GetAppStreamName(AppId)))
          Next

          Return Apps
        End Using
      End SyncLock

    End Function

    ''' <summary>
    ''' Apps whose metadata has no "stream" entry get an empty stream name.
    ''' </summary>
    Private Shared Function GetAppStreamName(ByVal pAppIdentifier As Qlik.Engine.AppIdentifier) As String
      Dim StreamStructure As Qlik.Engine.AbstractStructure = pAppIdentifier.Meta.Get(Of Qlik.Engine.AbstractStructure)("stream")

      If StreamStructure Is Nothing Then
        Return String.Empty
      Else
        Return StreamStructure.Get(Of String)("name")
      End If
    End Function

    ''' <summary>
    ''' Only the call to GetLocation is locked. Opening the app and setting up the browser happen
    ''' outside the lock.
    ''' </summary>
    Friend Shared Function ConnectToApp(ByVal pDatasource As Persistency.Entities.QlikSenseServerAppDatasource) As QlikSenseAppConnector
      Dim Session As Qlik.Engine.Session = Nothing
      Dim Location As Qlik.Engine.Location = Nothing
      Dim App As Qlik.Engine.App = Nothing
      Dim AppIdentifier As Qlik.Engine.AppIdentifier = Nothing
      Dim WebBrowser As WebBrowser = Nothing

      SyncLock LocationLock
        Location = GetLocation(pDatasource.Host, pDatasource.Port, pDatasource.Protocol, pDatasource.VirtualProxyPath, If(pDatasource.UseCredentials, pDatasource.Credentials, RuntimeContext.Credentials))
      End SyncLock

      AppIdentifier = New Qlik.Engine.AppIdentifier With {.AppId = pDatasource.AppId}
      ' Each call gets its own Qlik session name through a new GUID, so two connectors to the same
      ' app do not share an engine session.
      Session = Qlik.Engine.Session.WithApp(AppIdentifier, "mdsession_" & Guid.NewGuid.ToString)
      App = Location.App(AppIdentifier, Session)

      'create an instance of WebBrowser that is used to store cookies for re-use later on
      'no need to worry about disposing here. it will be stored in the object created below
      'for re-use when the object is reused
      WebBrowser = WebBrowser.CreateInstance

      'add the session cookie to the browser instance in order to be able to access it from a browser
      'this is used in particular for saving screenshots and exporting to pdf
      WebBrowser.SetCookie(
        New WebBrowserCookie(
          Location.ServerUri.Scheme & Uri.SchemeDelimiter & Location.ServerUri.Host,
          Location.SessionCookie.Split({"="c}, 2).First,
          Location.SessionCookie.Split({"="c}, 2).Last
        )
      )

      ' The connector receives the data source's credentials only when UseCredentials is set, and
      ' Nothing otherwise, even though the runtime credentials were used to log in.
      Return New QlikSenseAppConnector(pDatasource, App, AppIdentifier, New QlikSenseLocation(Location), If(pDatasource.UseCredentials, pDatasource.Credentials, Nothing), WebBrowser)

    End Function

  End Class

End Namespace
