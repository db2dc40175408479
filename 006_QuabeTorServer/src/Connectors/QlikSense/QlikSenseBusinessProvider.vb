' Lists the apps on a Qlik Sense cloud tenant and opens a connector to one of them. GetApps pages
' through the REST API twice: first to map space IDs to space names, then to list the apps with
' their space names. ConnectToApp uses that list to check that the requested app exists. It then
' gets a cached or new QcsLocation, opens the app under a fresh custom session, and prepares a web
' browser that carries the same API key and session ID. ConnectToApp holds the shared write lock
' while it reads the location cache and opens the app.
Option Compare Binary
Option Explicit On
Option Infer Off
Option Strict On

Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Logging
Imports Newtonsoft.Json.Linq
Imports Qlik.Engine
Imports Qlik.Sense.Client
Imports Qlik.Sense.JsonRpc
Imports Qlik.Sense.RestClient
Imports System.Text
Imports System.Threading

Namespace Connectors.QlikSense

  Friend Class QlikSenseBusinessProvider

#Region "Constructors / Destructors"

#End Region

#Region "Properties"

    ''' <summary>
    ''' Only ConnectToApp takes this lock. NoRecursion means GetLocation must never acquire it
    ''' again, because it already runs inside the write lock.
    ''' </summary>
    Private Shared ReadOnly Property Lock As New ReaderWriterLockSlim(LockRecursionPolicy.NoRecursion)

    Private Shared ReadOnly Property LogWriter As New RawLogWriter("QlikSenseBusinessProvider")

    ''' <summary>
    ''' Keyed by GetLocationHash, so each URL and API key pair gets one authenticated location.
    ''' Entries are never removed here.
    ''' </summary>
    Private Shared ReadOnly Property CachedLocationsByHash As New ConcurrentDictionary(Of String, QcsLocation)

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns the cached location for this URL and key, or builds one from the URL, sets it to use
    ''' the API key, and stores it. The lookup and the add sit inside one CreateLock block.
    ''' Returning from inside the Using still disposes that block.
    ''' </summary>
    Private Shared Function GetLocation(ByVal pUrl As String, ByVal pApiKey As String) As QcsLocation

      Dim lLocation As QcsLocation = Nothing
      Dim lUrl As String = String.Empty
      Dim lHash As String = String.Empty

      LogWriter.WriteDebug($"Requesting session to Qlik Sense Business '{pUrl}'.")

      ' The original URL casing goes to FromUri. Only the cache key is lower-cased.
      lUrl = pUrl
      lHash = GetLocationHash(pUrl, pApiKey)

      Using CachedLocationsByHash.CreateLock

        If CachedLocationsByHash.ContainsKey(lHash) Then

          Return CachedLocationsByHash.Item(lHash)

        End If

        lLocation = DirectCast(QcsLocation.FromUri(lUrl), QcsLocation)
        lLocation.AsApiKey(pApiKey)
        CachedLocationsByHash.Add(lHash, lLocation)

        Return lLocation

      End Using

    End Function

    ''' <summary>
    ''' Builds the key from the lower-cased URL, a fixed separator and the unchanged API key. URLs
    ''' that differ only in case share an entry, but keys that differ in case do not.
    ''' </summary>
    Private Shared Function GetLocationHash(ByVal pUrl As String, ByVal pApiKey As String) As String

      Dim lStringBuilder As New StringBuilder

      lStringBuilder.Append(pUrl.ToLower)
      lStringBuilder.Append("☼" & pApiKey)

      Return lStringBuilder.ToString

    End Function

    ''' <summary>
    ''' Returns True only if listing the app identifiers finishes within two minutes. A timeout
    ''' returns False from Wait, and any exception is turned into False.
    ''' </summary>
    Private Shared Function ValidateLocation(ByVal pLocation As Location) As Boolean

      Try
        Return pLocation.GetAppIdentifiersAsync.Wait(TimeSpan.FromMinutes(2))
      Catch e As Exception
        Return False
      End Try

    End Function

    Friend Shared Function GetApps(ByVal pUrl As String, ByVal pApiKey As String) As IEnumerable(Of QlikSenseAppReference)

      Dim lApps As New List(Of QlikSenseAppReference)
      Dim l_JSpaces As New Dictionary(Of String, String)
      Dim l_JObject As JObject = Nothing
      Dim l_RestClient As RestClient = Nothing
      Dim l_Url As String = String.Empty

      l_RestClient = New RestClient(pUrl)
      l_RestClient.AsJwtViaQcs(pApiKey)

      ' Apps with no spaceId are looked up under the empty key, so they get an empty space name
      ' instead of failing the lookup.
      l_JSpaces.Add(String.Empty, String.Empty)

      l_Url = "/api/v1/spaces?limit=100"
      Do

        l_Url = l_Url.Substring(l_Url.IndexOf("/api/"))
        l_JObject = l_RestClient.Get(Of JObject)(l_Url)

        For Each l_JToken As JToken In l_JObject("data")
          ' Add throws if the same space ID appears twice.
          l_JSpaces.Add(l_JToken.Value(Of String)("id"), l_JToken.Value(Of String)("name"))
        Next

        ' Paging continues only while links.next.href exists and is not empty. Otherwise the loop
        ' ends after the current page.
        If l_JObject.ContainsKey("links") AndAlso CType(l_JObject.GetValue("links"), JObject).ContainsKey("next") AndAlso CType(CType(l_JObject.GetValue("links"), JObject).GetValue("next"), JObject).ContainsKey("href") AndAlso CType(CType(l_JObject.GetValue("links"), JObject).GetValue("next"), JObject).GetValue("href").Value(Of String) <> String.Empty Then
          l_Url = CType(CType(l_JObject.GetValue("links"), JObject).GetValue("next"), JObject).GetValue("href").Value(Of String)
          Continue Do
        End If

        Exit Do

      Loop

      l_Url = "/api/v1/items?resourceType=app&limit=100"
      Do

        l_Url = l_Url.Substring(l_Url.IndexOf("/api/"))
        l_JObject = l_RestClient.Get(Of JObject)(l_Url)

        For Each l_JToken As JToken In l_JObject("data")
          ' A spaceId that was not returned by the spaces pass makes Item throw
          ' KeyNotFoundException.
          lApps.Add(New QlikSenseAppReference(l_JToken.Value(Of String)("resourceId"), l_JToken.Value(Of String)("name"), l_JSpaces.Item(If(l_JToken.Value(Of String)("spaceId") Is Nothing, String.Empty, l_JToken.Value(Of String)("spaceId")))))
        Next

        If l_JObject.ContainsKey("links") AndAlso CType(l_JObject.GetValue("links"), JObject).ContainsKey("next") AndAlso CType(CType(l_JObject.GetValue("links"), JObject).GetValue("next"), JObject).ContainsKey("href") AndAlso CType(CType(l_JObject.GetValue("links"), JObject).GetValue("next"), JObject).GetValue("href").Value(Of String) <> String.Empty Then
          l_Url = CType(CType(l_JObject.GetValue("links"), JObject).GetValue("next"), JObject).GetValue("href").Value(Of String)
          Continue Do
        End If

        Exit Do

      Loop

      Return lApps

    End Function

    ''' <summary>
    ''' Reads the "stream" structure from the app's metadata and returns its name, or an empty
    ''' string when the app has no stream.
    ''' </summary>
    Private Shared Function GetAppStreamName(ByVal pAppIdentifier As AppIdentifier) As String

      Dim lStream As AbstractStructure = DirectCast(pAppIdentifier.Meta, AbstractStructure).[Get](Of AbstractStructure)("stream")

      If lStream Is Nothing Then

        Return String.Empty

      Else

        Return lStream.[Get](Of String)("name")

      End If

    End Function

    Friend Shared Function ConnectToApp(ByVal pDatasource As Persistency.Entities.QlikSenseBusinessAppDatasource) As QlikSenseAppConnector

      Dim lSessionToken As SessionToken = Nothing
      Dim lSessionId As String = String.Empty
      Dim lLocation As QcsLocation = Nothing
      Dim lApp As App = Nothing
      Dim lAppIdentifier As AppIdentifier = Nothing
      Dim lBrowser As Web.WebBrowser = Nothing
      Dim lApps As IEnumerable(Of QlikSenseAppReference) = Nothing
      Dim lAppFound As Boolean = False

      ' The REST listing runs before the lock is taken, so slow paging does not block other
      ' callers of ConnectToApp.
      lApps = GetApps(pDatasource.Url, pDatasource.ApiKey)

      Lock.EnterWriteLock()

      Try

        lLocation = GetLocation(pDatasource.Url, pDatasource.ApiKey)

        'This might be a little cumbersome: the only way to request a specific app is to find the app ID. Therefore, we connect to the location first, obtain an enumerable
        'of all available apps and select the one for which the ID matches with our own application ID.
        For Each lAppReference As QlikSenseAppReference In lApps

          If lAppReference.Id = pDatasource.AppId Then

            lAppFound = True

            Exit For

          End If

        Next

        ' Throws before any session is opened when the ID is missing from the listing.
        If Not lAppFound Then Throw New Exception($"The application with ID '{pDatasource.AppId}' could not be found on Qlik Sense Business!")

        lAppIdentifier = New AppIdentifier
        lAppIdentifier.AppId = pDatasource.AppId

        ' Each call gets a new GUID-based session ID. The same ID is sent in the X-Qlik-Session
        ' header, so the browser works in the engine session opened for this app.
        lSessionId = $"mdsession_{Guid.NewGuid.ToString}"
        lSessionToken = SessionToken.Custom(lSessionId)

        lApp = DirectCast(lLocation.App(lAppIdentifier.AppId, lSessionToken, False), App)

        lBrowser = Web.WebBrowser.CreateInstance
        lBrowser.SetHttpHeader(New Web.WebBrowserHttpHeader("Authorization", $"Bearer {pDatasource.ApiKey}"))
        lBrowser.SetHttpHeader(New Web.WebBrowserHttpHeader("X-Qlik-Session", lSessionId))

      Finally

        ' The lock is released even when the app lookup or opening throws.
        Lock.ExitWriteLock()

      End Try

      ' Built outside the lock from the values gathered under it.
      Return New QlikSenseAppConnector(pDatasource, lApp, lAppIdentifier, New QlikSenseLocation(lLocation, pDatasource.Url), Nothing, lBrowser)

    End Function

#End Region

  End Class

End Namespace
