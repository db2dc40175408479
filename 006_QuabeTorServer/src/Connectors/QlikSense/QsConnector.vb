' Connects to a Qlik Sense Desktop engine running locally, using JSON-RPC over WebSockets on
' localhost port 4848. The abstract base declares hooks for listing apps, building app settings,
' opening connections and creating browsers. OpenApp bundles a datasource, a user identity and a
' QsApp built around this connector. The desktop subclass sends every connection through its
' three-argument EstablishRpcConnection, which waits for the engine's OnConnected greeting before
' returning the open connection. App listing sends GetDocList over one such connection and derives
' a subfolder name from each document path.
Imports System.Collections.ObjectModel
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Json.Rpc
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Services.Metrics
Imports QuabeTor.Server.Web

Namespace Connectors.QlikSense

  ''' <summary>
  ''' Base class to derive from for classes responsible for communicating with Qlik Sense.
  ''' </summary>
  Friend MustInherit Class QsConnector

    Friend MustOverride Function GetAppIdentifiers() As IEnumerable(Of QsAppIdentifier)

    Friend MustOverride Function GetAppSettings(pAppId As String) As QsAppSettings

    Protected MustOverride Function EstablishRpcConnection() As JsonRpcConnection

    Friend MustOverride Function EstablishRpcConnection(pAppId As String, ByRef pEngineSessionId As String) As JsonRpcConnection

    Protected MustOverride Function EstablishRpcConnection(pUri As Uri, pCookies() As JsonRpcCookie, pHeaders() As JsonRpcHeader) As JsonRpcConnection

    Protected MustOverride Function CreateAppWebBrowser(pEngineSessionId As String) As WebBrowser

    ''' <summary>
    ''' CreateAppWebBrowser is passed as a delegate, so QsApp can ask for a browser later with an
    ''' engine session id; the app id comes from the datasource.
    ''' </summary>
    Friend Function OpenApp(pDatasource As QlikSenseAppDatasource, pIdentity As UserIdentity) As QsAppConnector
      Return New QsAppConnector(pDatasource, New QsApp(Me, AddressOf CreateAppWebBrowser, pDatasource.GetAppId), pIdentity)
    End Function

  End Class

  Friend Class QsDesktopConnector
    Inherits QsConnector

    Friend Overrides Function GetAppIdentifiers() As IEnumerable(Of QsAppIdentifier)
      Dim lId As String = String.Empty
      Dim lTitle As String = String.Empty
      Dim lSubFolder As String = String.Empty
      Dim lAppInfoList As New List(Of QsAppIdentifier)
      Dim lDefaultAppLocation As String = String.Empty

      ' The path is lowercased here and at the comparison below, so the match ignores case. For
      ' example, a document at "...\Documents\Qlik\Sense\Apps\Sales\a.qvf" gets subfolder "Sales",
      ' while one directly in the Apps folder gets an empty subfolder.
      lDefaultAppLocation = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Qlik\Sense\Apps").ToLower

      Using lRpcClient As JsonRpcConnection = EstablishRpcConnection()
        ' The request uses id -1 and blocks up to 30 seconds. Each qDocList entry supplies qDocId,
        ' which is the full file path, and qTitle.
        For Each lApp As Json.JsonObject In lRpcClient _
                                               .Send(New JsonRpcRequest(-1, "GetDocList"), TimeSpan.FromSeconds(30)).Result.GetArray("qDocList")

          lId = lApp.GetString("qDocId")
          lTitle = lApp.GetString("qTitle")

          If System.IO.Path.GetDirectoryName(lId).ToLower <> lDefaultAppLocation Then
            lSubFolder = System.IO.Path.GetDirectoryName(lId)
            lSubFolder = lSubFolder.Substring(lSubFolder.LastIndexOf("\") + 1)
          Else
            lSubFolder = String.Empty
          End If

          lAppInfoList.Add(New QsAppIdentifier(lId, lTitle, lSubFolder))
        Next
      End Using

      ' The list is wrapped read-only, so callers cannot add or remove identifiers.
      Return New ReadOnlyCollection(Of QsAppIdentifier)(lAppInfoList)
    End Function

    Friend Overrides Function GetAppSettings(pAppId As String) As QsAppSettings
      ' These are URL templates with %%...%% placeholders for the app, sheet, visualization and
      ' engine session ids, all aimed at the local desktop host.
      Return New QsAppSettings(pAppId, _
                               "http://localhost:4848/sense/app/%%AppId%%/sheet/%%SheetId%%/state/analysis", _
                               "http://localhost:4848/single/?appid=%%AppId%%&sheet=%%VisualizationId%%&opt=nointeraction,noselections&identity=%%EngineSessionId%%", _
                               "http://localhost:4848/single/?appid=%%AppId%%&obj=%%VisualizationId%%&opt=nointeraction,noselections&identity=%%EngineSessionId%%")
    End Function

    Protected Overrides Function EstablishRpcConnection() As JsonRpcConnection
      Return Me.EstablishRpcConnection(New Uri("ws://localhost:4848/app"), {}, {})
    End Function

    Friend Overrides Function EstablishRpcConnection(pAppId As String, ByRef pEngineSessionId As String) As JsonRpcConnection
      Dim lUrl As String = String.Empty

      ' A new GUID-based id is created on every call and returned through ByRef. Because of the
      ' "quabetor_" prefix it is never empty, so the URL always gets the identity segment.
      pEngineSessionId = $"quabetor_{Guid.NewGuid.ToString}"

      ' UrlEncode writes spaces as "+", which is rewritten to "%20" for use in a path segment; for
      ' example, "My App.qvf" becomes "My%20App.qvf".
      lUrl = $"ws://localhost:4848/app/{System.Web.HttpUtility.UrlEncode(pAppId).Replace("+", "%20")}"
      If pEngineSessionId <> String.Empty Then lUrl = lUrl & $"/identity/{pEngineSessionId}"

      Return EstablishRpcConnection(New Uri(lUrl), {}, {})
    End Function

    Protected Overrides Function EstablishRpcConnection(pUri As Uri, pCookies() As JsonRpcCookie, pHeaders() As JsonRpcHeader) As JsonRpcConnection
      Dim lRpcClient As New JsonRpcConnection(pUri, pCookies, pHeaders)
      Dim lRpcRequest As JsonRpcRequest

      Try
        ' The engine's first message must be the OnConnected notification. Receive waits up to 30
        ' seconds, and Monitoring records success or failure either way.
        lRpcRequest = lRpcClient.Receive(TimeSpan.FromSeconds(30), "Unknown", -1, True).AsRequest

        If lRpcRequest.Method <> "OnConnected" Then
          Monitoring.Instance.IncrementQsWsConnectionAttempt(0, False)
          Throw New Exception($"JSON RPC request method 'OnConnected' was expected, but '{lRpcRequest.Method}' has been received.")
        Else
          Monitoring.Instance.IncrementQsWsConnectionAttempt(0, True)
        End If
      Catch
        ' On any failure, whether a timeout or a wrong method, the connection is disposed before
        ' rethrowing, so the caller never receives a half-open client.
        lRpcClient.Dispose()
        Throw
      End Try

      lRpcRequest = Nothing

      Return lRpcClient
    End Function

    Protected Overrides Function CreateAppWebBrowser(pEngineSessionId As String) As WebBrowser
      ' The desktop variant ignores the engine session id and returns a plain browser instance.
      Return WebBrowser.CreateInstance()
    End Function

  End Class

End Namespace
