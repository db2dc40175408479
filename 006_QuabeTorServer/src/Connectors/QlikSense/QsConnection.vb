' Builds connections to three kinds of Qlik Sense deployment (SaaS tenant, local desktop,
' on-premise server) and uses them to list apps, open an app over an RPC websocket, and prepare a
' web browser that carries the same credentials. The From* factories fill an immutable settings
' object with the websocket URL, the page URL templates and an authentication key, and every RPC
' connection is then made through CreateRpcConnection. Authentication cookies are shared by all
' instances in a static dictionary keyed by that authentication key and guarded by one static
' write lock. A cookie reported back through NotifyAuthenticationCookie is therefore reused by
' later connections, and by CreateWebBrowser, for any connection with the same key.
Imports System.Net.Http
Imports System.Threading
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Connectors.QlikSense.Rpc
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Web

Namespace Connectors.QlikSense
  Friend Class QsConnection
    Implements IRpcConnectionInitiator

#Region "Settings"

    ''' <summary>
    ''' Chooses the branches in GetAppIdentifiers, OpenApp and CreateWebBrowser; each factory sets
    ''' exactly one value.
    ''' </summary>
    Private Enum QsInstanceType As Byte
      QsSaas = 0
      QsDesktop = 1
      QsOnPremise = 2
    End Enum

    ''' <summary>
    ''' Immutable once built: the properties are read-only and are set only by the constructor,
    ''' which the factory methods call.
    ''' </summary>
    Private Class QsConnectionSettings

      Friend ReadOnly Property InstanceType As QsInstanceType = QsInstanceType.QsSaas
      Friend ReadOnly Property Url As String = String.Empty
      Friend ReadOnly Property RpcHeaders As RpcHeader() = Nothing
      Friend ReadOnly Property RpcCookies As RpcCookie() = Nothing
      Friend ReadOnly Property AppVisitorUrlTemplate As String = String.Empty
      Friend ReadOnly Property AppSheetUrlTemplate As String = String.Empty
      Friend ReadOnly Property AppVisualizationUrlTemplate As String = String.Empty
      Friend ReadOnly Property DefaultThemeUrl As String = String.Empty
      Friend ReadOnly Property CustomThemeUrlTemplate As String = String.Empty
      ''' <summary>
      ''' Key into the shared RpcAuthenticationCookies dictionary, so connections built with the
      ''' same key share one cached cookie.
      ''' </summary>
      Friend ReadOnly Property AuthenticationSessionHash As String = String.Empty
      Friend ReadOnly Property AuthenticationMethod As RpcAuthenticationMethod = RpcAuthenticationMethod.None
      Friend ReadOnly Property AuthenticationCredentials As Net.NetworkCredential = Nothing

      Friend Sub New(pInstanceType As QsInstanceType, pUrl As String, pRpcHeaders As RpcHeader(), pRpcCookies As RpcCookie(), pAppVisitorUrlTemplate As String, pAppSheetUrlTemplate As String, pAppVisualizationUrlTemplate As String, pAuthenticationSessionHash As String, pAuthenticationMethod As RpcAuthenticationMethod, pAuthenticationCredentials As Net.NetworkCredential)
        'Default parameterless constructor is not accessible
        Me.InstanceType = pInstanceType
        Me.Url = pUrl.Replace("https://", "wss://").Replace("http://", "ws://")
        Me.RpcHeaders = pRpcHeaders
        Me.RpcCookies = pRpcCookies
        Me.AppVisitorUrlTemplate = pAppVisitorUrlTemplate
        Me.AppSheetUrlTemplate = pAppSheetUrlTemplate
        Me.AppVisualizationUrlTemplate = pAppVisualizationUrlTemplate
        Me.AuthenticationSessionHash = pAuthenticationSessionHash
        Me.AuthenticationMethod = pAuthenticationMethod
        Me.AuthenticationCredentials = pAuthenticationCredentials
      End Sub

    End Class

    Private _Settings As QsConnectionSettings = Nothing

#End Region 'Settings

#Region "Properties"

    ''' <summary>
    ''' Set once by the private constructor and never replaced, so every member reads the same
    ''' settings.
    ''' </summary>
    Private ReadOnly Property Settings As QsConnectionSettings
      Get
        Return _Settings
      End Get
    End Property

    ''' <summary>
    ''' A new Uri is parsed from the websocket URL on each call. CreateWebBrowser reads its Scheme
    ''' and Host twice per cookie.
    ''' </summary>
    Friend ReadOnly Property Url As Uri
      Get
        Return New Uri(Settings.Url)
      End Get
    End Property

    ''' <summary>
    ''' Static, so one lock serialises cookie access across every QsConnection instance. Recursion
    ''' is allowed, so a thread that already holds the write lock can enter it again.
    ''' </summary>
    Private Shared ReadOnly Property RpcConnectionLock As New ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion)

    ''' <summary>
    ''' Maps AuthenticationSessionHash to the last cookie reported for it. Shown code reads and
    ''' writes it only while holding RpcConnectionLock's write lock.
    ''' </summary>
    Private Shared ReadOnly Property RpcAuthenticationCookies As New Dictionary(Of String, RpcCookie)

#End Region 'Properties

#Region "Constructors"

    ''' <summary>
    ''' Private, so instances come only from the three From* factories.
    ''' </summary>
    Private Sub New(pSettings As QsConnectionSettings)
      MyBase.New()
      _Settings = pSettings
    End Sub

#End Region 'Constructors

#Region "Interfaces"

#Region "IRpcConnectionInitiator"

    ''' <summary>
    ''' Stores or overwrites the cookie for this connection's key. The guard requires the write lock
    ''' on the calling thread. In this file that lock is held only inside CreateRpcConnection,
    ''' around the RpcConnection constructor that receives Me, and inside GetAuthenticationCookies.
    ''' </summary>
    Private Sub NotifyAuthenticationCookie(pCookie As RpcCookie) Implements IRpcConnectionInitiator.NotifyAuthenticationCookie
      Debug.Assert(QsConnection.RpcConnectionLock.IsWriteLockHeld, "An RPC connection authentication callback has been issued when there is no lock for Qlik Sense connections in place.")
      ' The assert only stops debug builds; this throw enforces the same rule in release builds.
      If Not QsConnection.RpcConnectionLock.IsWriteLockHeld Then Throw New Exception("An RPC connection authentication callback has been issued when there is no lock for Qlik Sense connections in place.")

      QsConnection.RpcAuthenticationCookies(Settings.AuthenticationSessionHash) = pCookie
    End Sub

#End Region 'IRpcConnectionInitiator

#End Region 'Interfaces

#Region "Methods"

#Region "FromQsSaaS"

    ''' <summary>
    ''' The RPC URL is the tenant URL plus "/app", and the API key travels as a Bearer Authorization
    ''' header. The cookie key joins the lowercased tenant URL and the lowercased key with "☼", so
    ''' case differences in either still share one cookie.
    ''' </summary>
    Friend Shared Function FromQsSaaS(pTenantUrl As String, pApiKey As String) As QsConnection
      Return New QsConnection(New QsConnectionSettings(QsInstanceType.QsSaas, pTenantUrl + "/app", {New RpcHeader("Authorization", "Bearer " + pApiKey)}, {}, pTenantUrl + "/sense/app/%%AppId%%/sheet/%%SheetId%%/state/analysis", pTenantUrl + "/single/?appid=%%AppId%%&sheet=%%VisualizationId%%&opt=nointeraction,noselections", pTenantUrl + "/single/?appid=%%AppId%%&obj=%%VisualizationId%%&opt=nointeraction,noselections", pTenantUrl.ToLower + "☼" + pApiKey.ToLower, RpcAuthenticationMethod.Header, Nothing))
    End Function

#End Region 'FromQsSaaS

#Region "FromQsDesktop"

    ''' <summary>
    ''' Fixed local endpoint on port 4848 with no authentication. Every desktop connection shares
    ''' the key "qsdesktop" and so also shares one cached cookie.
    ''' </summary>
    Friend Shared Function FromQsDesktop() As QsConnection
      Return New QsConnection(New QsConnectionSettings(QsInstanceType.QsDesktop, "http://localhost:4848/app/", {}, {}, "http://localhost:4848/sense/app/%%AppId%%/sheet/%%SheetId%%/state/analysis", "http://localhost:4848/single/?appid=%%AppId%%&sheet=%%VisualizationId%%&opt=nointeraction,noselections&identity=%%EngineSessionId%%", "http://localhost:4848/single/?appid=%%AppId%%&obj=%%VisualizationId%%&opt=nointeraction,noselections&identity=%%EngineSessionId%%", "qsdesktop", RpcAuthenticationMethod.None, Nothing))
    End Function

#End Region 'FromQsDesktop

#Region "FromQsOnPremise"

    Friend Shared Function FromQsOnPremise(pHostName As String, pPort As Integer, pVirtualProxy As String, pProtocol As WebProtocol, pAccountName As String, pPassword As String) As QsConnection
      Return New QsConnection(New QsConnectionSettings(QsInstanceType.QsOnPremise, WebSupporter.GetUriScheme(pProtocol) + "://" + pHostName + If(pPort = WebSupporter.GetDefaultPort(pProtocol), String.Empty, ":" + pPort.ToString) + If(pVirtualProxy = String.Empty, String.Empty, "/" + pVirtualProxy) + "/app/", {}, {}, WebSupporter.GetUriScheme(pProtocol) + "://" + pHostName + If(pPort = WebSupporter.GetDefaultPort(pProtocol), String.Empty, ":" + pPort.ToString) + If(pVirtualProxy = String.Empty, String.Empty, "/" + pVirtualProxy) + "/sense/app/%%AppId%%/sheet/%%SheetId%%/state/analysis", WebSupporter.GetUriScheme(pProtocol) + "://" + pHostName + If(pPort = WebSupporter.GetDefaultPort(pProtocol), String.Empty, ":" + pPort.ToString) + If(pVirtualProxy = String.Empty, String.Empty, "/" + pVirtualProxy) + "/single/?appid=%%AppId%%&sheet=%%VisualizationId%%&opt=nointeraction,noselections&identity=%%EngineSessionId%%", WebSupporter.GetUriScheme(pProtocol) + "://" + pHostName + If(pPort = WebSupporter.GetDefaultPort(pProtocol), String.Empty, ":" + pPort.ToString) + If(pVirtualProxy = String.Empty, String.Empty, "/" + pVirtualProxy) + "/single/?appid=%%AppId%%&obj=%%VisualizationId%%&opt=nointeraction,noselections&identity=%%EngineSessionId%%", WebSupporter.GetUriScheme(pProtocol) + "://" + pHostName + If(pPort = WebSupporter.GetDefaultPort(pProtocol), String.Empty, ":" + pPort.ToString) + If(pVirtualProxy = String.Empty, String.Empty, "/" + pVirtualProxy) + "/app/☼" + pAccountName + "☼" + pPassword, RpcAuthenticationMethod.Ntlm, New Net.NetworkCredential(GetEffectiveAccountName(pAccountName), pPassword)))
    End Function

#End Region 'FromQsOnPremise

#Region "GetAppIdentifiers"

    Friend Function GetAppIdentifiers() As IEnumerable(Of QsAppIdentifier)
      Dim lAppId As String = String.Empty
      Dim lAppTitle As String = String.Empty
      Dim lAppStream As String = String.Empty
      Dim lAppIdentifiers As New List(Of QsAppIdentifier)
      Dim lDesktopAppsFolder As String = String.Empty

      ' The desktop apps folder is worked out up front and lowercased so it can be compared
      ' case-insensitively with each document's directory below.
      If Settings.InstanceType = QsInstanceType.QsDesktop Then
        lDesktopAppsFolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        If Not lDesktopAppsFolder.EndsWith("\") Then lDesktopAppsFolder += "\"
        lDesktopAppsFolder += "Qlik\Sense\Apps"
        lDesktopAppsFolder = lDesktopAppsFolder.ToLower
      End If
      Select Case Settings.InstanceType
        Case QsInstanceType.QsSaas
          ' SaaS lists apps through the REST API instead of GetDocList over RPC.
          Return GetSaasAppIdentifiers()
        Case Else
          ' A short-lived connection to the base URL. It is disposed when the Using block ends,
          ' which happens after the collection is returned.
          Using lRpcConnection As RpcConnection = CreateRpcConnection()
            For Each lDoc As JsonNode In lRpcConnection.Send(-1, "GetDocList", New RpcParameter() {}).GetArray("qDocList", Nothing)
              lAppId = lDoc.GetString("qDocId", "")
              lAppTitle = lDoc.GetString("qTitle", "")
              Select Case Settings.InstanceType
                Case QsInstanceType.QsDesktop
                  lAppStream = String.Empty
                  ' An app stored directly in the default Apps folder has no stream. An app in
                  ' another folder takes that folder's last name as its stream, so
                  ' "...\Documents\Qlik\Sense\Apps\Finance\Budget.qvf" gets "Finance".
                  If System.IO.Path.GetDirectoryName(lAppId).ToLower <> lDesktopAppsFolder Then
                    lAppStream = System.IO.Path.GetDirectoryName(lAppId)
                    lAppStream = lAppStream.Substring(lAppStream.LastIndexOf("\") + 1)
                  End If
                Case QsInstanceType.QsOnPremise
                  ' Apps with no qMeta/stream object, such as unpublished ones, get an empty
                  ' stream. Otherwise the stream's name is used.
                  If lDoc.GetObject("qMeta/stream", Nothing) Is Nothing Then
                    lAppStream = String.Empty
                  Else
                    lAppStream = lDoc.GetString("qMeta/stream/name", "")
                  End If
              End Select
              lAppIdentifiers.Add(New QsAppIdentifier(lAppId, lAppTitle, lAppStream))
            Next
            Return New ObjectModel.ReadOnlyCollection(Of QsAppIdentifier)(lAppIdentifiers)
          End Using
      End Select
    End Function

#End Region 'GetAppIdentifiers

#Region "GetSaasAppIdentifiers"

    ''' <summary>
    ''' Calls the tenant's REST API in two paged passes. The first maps space ids to names. The
    ''' second lists app items and resolves each item's spaceId through that map.
    ''' </summary>
    Private Function GetSaasAppIdentifiers() As IEnumerable(Of QsAppIdentifier)
      Dim lRequestUrl As String = String.Empty
      Dim lApiUrl As String = String.Empty
      Dim lResponse As JsonObject = Nothing
      Dim lAppIdentifiers As New List(Of QsAppIdentifier)
      Dim lSpaceNames As New Dictionary(Of String, String)

      lApiUrl = "https://" + New Uri(Settings.Url).Host + "/api/v1"
      ' Seeds an empty id, so apps without a spaceId (read as "") resolve to an empty stream name.
      lSpaceNames.Add(String.Empty, String.Empty)
      Using lHttpClient As New HttpClient
        For Each lHeader As RpcHeader In Settings.RpcHeaders
          If lHeader.Name = "Authorization" Then
            ' Splits the stored "Bearer <key>" header on spaces, using the first token as the
            ' scheme and the last as the parameter.
            lHttpClient.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue(lHeader.Value.Split(" "c).First, lHeader.Value.Split(" "c).Last)
            Exit For
          End If
        Next

        lRequestUrl = lApiUrl + "/spaces?limit=100"
        Do
          Dim lHttpResponse As HttpResponseMessage = ExtensionMethods.Await(Of HttpResponseMessage)(lHttpClient.GetAsync(lRequestUrl))
          If lHttpResponse.StatusCode <> Net.HttpStatusCode.OK Then Throw New Exception("The Qlik SaaS instance returned HTTP status '" + lHttpResponse.StatusCode.ToString + "'.")
          lResponse = JsonObject.FromJsonString(ExtensionMethods.Await(Of String)(lHttpResponse.Content.ReadAsStringAsync))
          For Each lSpace As JsonNode In lResponse.GetArray("data", Nothing)
            ' Add throws if the API reports the same space id twice.
            lSpaceNames.Add(lSpace.GetString("id", ""), lSpace.GetString("name", ""))
          Next
          ' Paging ends when the response has no links/next/href, because the default "" stops the
          ' loop.
          lRequestUrl = lResponse.GetString("links/next/href", "")
        Loop Until lRequestUrl = String.Empty

        lRequestUrl = lApiUrl + "/items?resourceType=app&limit=100"
        Do
          Dim lHttpResponse As HttpResponseMessage = ExtensionMethods.Await(Of HttpResponseMessage)(lHttpClient.GetAsync(lRequestUrl))
          If lHttpResponse.StatusCode <> Net.HttpStatusCode.OK Then Throw New Exception("The Qlik SaaS instance returned HTTP status '" + lHttpResponse.StatusCode.ToString + "'.")
          lResponse = JsonObject.FromJsonString(ExtensionMethods.Await(Of String)(lHttpResponse.Content.ReadAsStringAsync))
          For Each lItem As JsonNode In lResponse.GetArray("data", Nothing)
            ' Indexing the dictionary throws KeyNotFoundException for a spaceId that was not
            ' listed by the spaces pass.
            lAppIdentifiers.Add(New QsAppIdentifier(lItem.GetString("resourceId", ""), lItem.GetString("name", ""), lSpaceNames(lItem.GetString("spaceId", ""))))
          Next
          lRequestUrl = lResponse.GetString("links/next/href", "")
        Loop Until lRequestUrl = String.Empty
      End Using
      Return New ObjectModel.ReadOnlyCollection(Of QsAppIdentifier)(lAppIdentifiers)
    End Function

#End Region 'GetSaasAppIdentifiers

#Region "OpenApp"

    ''' <summary>
    ''' Builds an app-specific websocket URL per instance type, opens an RPC connection, sends
    ''' OpenDoc and passes connection, request and response to QsApp.FromRpcResponse.
    ''' pEngineSessionId selects an engine session: through an "/identity/" path segment on desktop
    ''' and on-premise, and through an X-Qlik-Session header on SaaS.
    ''' </summary>
    Friend Function OpenApp(pAppId As String, Optional pEngineSessionId As String = "") As QsApp
      Dim lRpcMessage As RpcMessage = Nothing
      Dim lResourceUri As String = String.Empty
      Dim lRpcHeaders As New List(Of RpcHeader)
      Dim lRpcCookies As New List(Of RpcCookie)
      Dim lRpcConnection As RpcConnection = Nothing
      Dim lRpcConnectionResetSettings As RpcConnectionResetSettings = Nothing

      Select Case Settings.InstanceType
        Case QsInstanceType.QsDesktop
          ' The desktop app id is URL-encoded and "+" is turned back into "%20", then every ".qvf"
          ' is removed. For example, "My App.qvf" becomes "My+App.qvf", then "My%20App.qvf", then
          ' "My%20App".
          lResourceUri = Settings.Url + System.Web.HttpUtility.UrlEncode(pAppId).Replace("+", "%20").Replace(".qvf", String.Empty)
          If pEngineSessionId <> String.Empty Then lResourceUri += "/identity/" + pEngineSessionId
          lRpcConnectionResetSettings = New RpcConnectionResetSettings(0, TimeSpan.Zero)
        Case QsInstanceType.QsOnPremise
          ' Settings.Url already ends in "/app/", so the id is appended directly. SaaS below needs
          ' the extra "/".
          lResourceUri = Settings.Url + pAppId
          If pEngineSessionId <> String.Empty Then lResourceUri += "/identity/" + pEngineSessionId
          lRpcConnectionResetSettings = New RpcConnectionResetSettings(0, TimeSpan.Zero)
        Case QsInstanceType.QsSaas
          lResourceUri = Settings.Url + "/" + pAppId
          ' This header is added even when pEngineSessionId is empty.
          lRpcHeaders.Add(New RpcHeader("X-Qlik-Session", pEngineSessionId))
          ' Same reset settings as the parameterless CreateRpcConnection overload, whereas desktop
          ' and on-premise pass zero and TimeSpan.Zero.
          lRpcConnectionResetSettings = New RpcConnectionResetSettings(5, TimeSpan.FromSeconds(5))
        Case Else
          Throw New Exception("The instance type '" + Settings.InstanceType.ToString + "' is not supported.")
      End Select
      ' This connection is only disposed here when opening the app fails. Otherwise it is handed
      ' to QsApp together with the OpenDoc message and its response.
      lRpcConnection = CreateRpcConnection(lResourceUri, lRpcHeaders.ToArray, lRpcCookies.ToArray, lRpcConnectionResetSettings)
      Try
        lRpcMessage = New RpcMessage(-1, "OpenDoc", New RpcParameter() {New RpcParameter("qDocName", pAppId)})
        ' Only %%AppId%% is filled in here, with the URI-encoded id. The %%SheetId%%,
        ' %%VisualizationId%% and %%EngineSessionId%% placeholders stay in the templates handed to
        ' QsAppSettings.
        Return QsApp.FromRpcResponse(New QsAppSettings(pAppId, pEngineSessionId, Settings.AppVisitorUrlTemplate.Replace("%%AppId%%", WebSupporter.EncodeUriComponent(pAppId)), Settings.AppSheetUrlTemplate.Replace("%%AppId%%", WebSupporter.EncodeUriComponent(pAppId)), Settings.AppVisualizationUrlTemplate.Replace("%%AppId%%", WebSupporter.EncodeUriComponent(pAppId))), lRpcConnection, lRpcConnection.Send(lRpcMessage), lRpcMessage)
      Catch
        lRpcConnection.Dispose()
        Throw
      End Try
    End Function

#End Region 'OpenApp

#End Region 'Methods

#Region "Helper methods"

#Region "CreateRpcConnection"

    ''' <summary>
    ''' Connection to the base URL with no extra headers or cookies, as used by GetDocList.
    ''' </summary>
    Private Function CreateRpcConnection() As RpcConnection
      Return CreateRpcConnection(Settings.Url, {}, {}, New RpcConnectionResetSettings(5, TimeSpan.FromSeconds(5)))
    End Function

    ''' <summary>
    ''' Combines the caller's headers and cookies with the settings' ones, then adds any cached
    ''' authentication cookie for this key. All of this, including the RpcConnection constructor,
    ''' runs under the shared write lock so that NotifyAuthenticationCookie's guard can pass.
    ''' </summary>
    Private Function CreateRpcConnection(pUrl As String, pHeaders() As RpcHeader, pCookies() As RpcCookie, pResetSettings As RpcConnectionResetSettings) As RpcConnection
      Dim lAuthenticationCookie As RpcCookie = Nothing
      Dim lRpcHeaders As New List(Of RpcHeader)
      Dim lRpcCookies As New List(Of RpcCookie)

      QsConnection.RpcConnectionLock.EnterWriteLock()
      Try
        lRpcHeaders.AddRange(pHeaders)
        lRpcHeaders.AddRange(Settings.RpcHeaders)
        lRpcCookies.AddRange(pCookies)
        lRpcCookies.AddRange(Settings.RpcCookies)

        If QsConnection.RpcAuthenticationCookies.TryGetValue(Settings.AuthenticationSessionHash, lAuthenticationCookie) Then
          lRpcCookies.Add(lAuthenticationCookie)
        End If
        ' Me is passed as the IRpcConnectionInitiator, which is how a newly issued authentication
        ' cookie reaches NotifyAuthenticationCookie.
        Return New RpcConnection(Me, pUrl, lRpcHeaders.ToArray, lRpcCookies.ToArray, Settings.AuthenticationMethod, Settings.AuthenticationCredentials, pResetSettings)
      Finally
        ' Released in Finally, so a failing constructor does not leave other instances blocked.
        QsConnection.RpcConnectionLock.ExitWriteLock()
      End Try
    End Function

#End Region 'CreateRpcConnection

#Region "GetAuthenticationCookies"

    ''' <summary>
    ''' Returns a read-only list with zero or one cookie: the cached one for this key, if present.
    ''' </summary>
    Friend Function GetAuthenticationCookies() As IEnumerable(Of RpcCookie)
      Dim lAuthenticationCookie As RpcCookie = Nothing
      Dim lAuthenticationCookies As New List(Of RpcCookie)

      ' A write lock, not a read lock, is taken even though this only reads, matching every other
      ' access to the shared dictionary.
      QsConnection.RpcConnectionLock.EnterWriteLock()
      Try
        If QsConnection.RpcAuthenticationCookies.TryGetValue(Settings.AuthenticationSessionHash, lAuthenticationCookie) Then lAuthenticationCookies.Add(lAuthenticationCookie)
        Return New ObjectModel.ReadOnlyCollection(Of RpcCookie)(lAuthenticationCookies)
      Finally
        QsConnection.RpcConnectionLock.ExitWriteLock()
      End Try
    End Function

#End Region 'GetAuthenticationCookies

#Region "CreateWebBrowser"

    ''' <summary>
    ''' Seeds a browser with the cached authentication cookie scoped to the scheme and host of Url.
    ''' On SaaS it also adds the settings' headers (the Bearer Authorization header) and the engine
    ''' session header, mirroring what OpenApp sends over RPC.
    ''' </summary>
    Friend Function CreateWebBrowser(pEngineSessionId As String) As WebBrowser
      Dim lWebBrowser As WebBrowser = Nothing

      lWebBrowser = WebBrowser.CreateInstance
      For Each lRpcAuthenticationCookie As RpcCookie In GetAuthenticationCookies()
        lWebBrowser.SetCookie(New WebBrowserCookie(Url.Scheme + "://" + Url.Host, lRpcAuthenticationCookie.Name, lRpcAuthenticationCookie.Value))
      Next
      Select Case Settings.InstanceType
        Case QsInstanceType.QsSaas
          For Each lHeader As RpcHeader In Settings.RpcHeaders
            lWebBrowser.SetHttpHeader(New WebBrowserHttpHeader(lHeader.Name, lHeader.Value))
          Next
          ' Same X-Qlik-Session value that OpenApp sends over RPC, so the browser and the RPC
          ' connection name the same engine session.
          lWebBrowser.SetHttpHeader(New WebBrowserHttpHeader("X-Qlik-Session", pEngineSessionId))
      End Select
      Return lWebBrowser
    End Function

#End Region 'CreateWebBrowser

#Region "GetEffectiveAccountName"

    ''' <summary>
    ''' If WindowsAccount reports a non-domain account whose Context equals this computer's name,
    ''' ignoring case, returns ".\" plus the account's Name. Any other name is returned unchanged.
    ''' </summary>
    Private Shared Function GetEffectiveAccountName(pAccountName As String) As String
      Dim lAccount As New Platform.Windows.WindowsAccount(pAccountName, String.Empty)

      If Not lAccount.IsDomainAccount AndAlso lAccount.Context.ToLower = My.Computer.Name.ToLower Then
        Return ".\" + lAccount.Name
      Else
        Return pAccountName
      End If
    End Function

#End Region 'GetEffectiveAccountName

#End Region 'Helper methods

  End Class

End Namespace
