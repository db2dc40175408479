Imports System.Text
Imports System.Threading

Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Web

Imports Newtonsoft.Json.Linq

Imports Qlik.Engine
Imports Qlik.Sense.RestClient

Namespace Connectors.QlikSense
    ''' <summary>
    ''' Connection provider for Qlik Sense Business.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class QlikSenseSaasProvider

#Region "Class properties"
        ''' <summary>
        ''' NoRecursion means a thread that already holds this lock and enters it again gets an
        ''' exception.
        ''' </summary>
        Private Shared ReadOnly Property Lock As New ReaderWriterLockSlim(LockRecursionPolicy.NoRecursion)
        Private Shared ReadOnly Property LogWriter As RawLogWriter = New RawLogWriter(NameOf(QlikSenseSaasProvider))
        ''' <summary>
        ''' One location per URL and API key pair, kept for the life of the process; entries are
        ''' never removed here.
        ''' </summary>
        Private Shared ReadOnly Property CachedLocationsByHash As New ConcurrentDictionary(Of String, QcsLocation)
#End Region

#Region "Class methods"
        'GESTIONE LOCATION
        Private Shared Function GetLocation(ByVal pUrl As String, ByVal pApiKey As String) As QcsLocation
            Dim lLocation As QcsLocation = Nothing
            Dim lUrl As String = String.Empty
            Dim lLocationHash As String = String.Empty

            LogWriter.WriteDebug("Requesting session to Qlik Sense Business '" & pUrl & "'.")

            'Get the URL.
            lUrl = pUrl

            'Get the location hash.
            lLocationHash = GetLocationHash(pUrl, pApiKey)

            'Check if the location is cached.
            Using CachedLocationsByHash.CreateLock()
                ' Lookup and insert happen inside one CreateLock scope, so concurrent callers with
                ' the same key share one location instead of each creating one.
                If CachedLocationsByHash.ContainsKey(lLocationHash) Then Return CachedLocationsByHash(lLocationHash)

                'Get the location.
                lLocation = QcsLocation.FromUri(lUrl)

                'Set the credentials.
                lLocation.AsApiKey(pApiKey)

                'Add the location to the local cache.
                CachedLocationsByHash.Add(lLocationHash, lLocation)

                'Return the location.
                Return lLocation
            End Using
        End Function

        Private Shared Function GetLocationHash(ByVal pUrl As String, ByVal pApiKey As String) As String
            Dim lStringBuilder As New StringBuilder

            'Used the formula {URL}☼{API_KEY} where URL is lowercase
            'to avoid location duplications.
            lStringBuilder.Append(pUrl.ToLower)
            lStringBuilder.Append("☼" & pApiKey)

            Return lStringBuilder.ToString
        End Function

        Private Shared Function ValidateLocation(ByVal pLocation As Location) As Boolean
            'Check that the location answers in time.
            Try
                Return pLocation.GetAppIdentifiersAsync().Wait(TimeSpan.FromMinutes(2))
            Catch ex As Exception
                Return False
            End Try
        End Function

        'GESTIONE DEGLI USER APP
        ''' <summary>
        ''' Gets all Qlik Sense Business apps.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetApps(ByVal pUrl As String, ByVal pApiKey As String) As IEnumerable(Of QlikSenseAppReference)
            ' Two paged passes: spaces first, to map space ids to names, then apps resolved
            ' against that map. The spaces pass must therefore finish first.
            Dim lReturnValue As New List(Of QlikSenseAppReference)
            Dim lStreamDictionary As New Dictionary(Of String, String)
            Dim lItemsJson As JObject = Nothing
            Dim lClient As RestClient = Nothing
            Dim lNextPageUrl As String = String.Empty

            'REPERIMENTO DEGLI STREAM
            'Retrieve a new REST client to consume the Qlik Sense APIs.
            lClient = New RestClient(pUrl)

            'Set the credentials.
            lClient.AsApiKeyViaQcs(pApiKey)

            'Add a default dictionary item for applications having no stream.
            lStreamDictionary.Add(String.Empty, String.Empty)

            'Set the next page URL (Spaces are supported only in Qlik Sense Business).
            lNextPageUrl = "/api/v1/spaces?limit=100"

            ' Paging continues while links.next.href is present and non-empty. A missing links,
            ' next or href ends the loop after the current page.
            Do
                'Issue the GET request.
                lNextPageUrl = lNextPageUrl.Substring(lNextPageUrl.IndexOf("/api/"))
                lItemsJson = lClient.Get(Of JObject)(lNextPageUrl)

                'Browse the returned values.
                For Each lItem As JToken In lItemsJson("data")
                    ' Dictionary.Add throws if the same space id arrives twice.
                    lStreamDictionary.Add(lItem.Value(Of String)("id"),
                                        lItem.Value(Of String)("name"))
                Next

                'Check if there are other items.
                If lItemsJson.ContainsKey("links") Then
                    If DirectCast(lItemsJson.GetValue("links"), JObject).ContainsKey("next") Then
                        If DirectCast(DirectCast(lItemsJson.GetValue("links"), JObject).GetValue("next"), JObject).ContainsKey("href") Then
                            If Not (DirectCast(DirectCast(lItemsJson.GetValue("links"), JObject).GetValue("next"), JObject).GetValue("href").Value(Of String) = String.Empty) Then
                                ' Here the href is stored as returned; it is trimmed to the API
                                ' path before the next request.
                                lNextPageUrl = DirectCast(DirectCast(lItemsJson.GetValue("links"), JObject).GetValue("next"), JObject).GetValue("href").Value(Of String)
                            Else
                                Exit Do
                            End If
                        Else
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop


            'RICERCA DELLE APP
            lNextPageUrl = "/api/v1/items?resourceType=app&limit=100"

            Do
                'Issue the GET request.
                lNextPageUrl = lNextPageUrl.Substring(lNextPageUrl.IndexOf("/api/"))
                lItemsJson = lClient.Get(Of JObject)(lNextPageUrl)

                'Browse the returned values.
                For Each lItem As JToken In lItemsJson("data")
                    ' A null spaceId maps to the empty-key entry added above, giving an empty
                    ' stream name. A spaceId missing from the spaces map throws
                    ' KeyNotFoundException.
                    lReturnValue.Add(New QlikSenseAppReference(lItem.Value(Of String)("resourceId"),
                                                               lItem.Value(Of String)("name"),
                                                               lStreamDictionary((If(lItem.Value(Of String)("spaceId") Is Nothing, String.Empty, lItem.Value(Of String)("spaceId"))))))
                Next

                'Check if there are other items.
                If lItemsJson.ContainsKey("links") Then
                    If DirectCast(lItemsJson.GetValue("links"), JObject).ContainsKey("next") Then
                        If DirectCast(DirectCast(lItemsJson.GetValue("links"), JObject).GetValue("next"), JObject).ContainsKey("href") Then
                            If Not (DirectCast(DirectCast(lItemsJson.GetValue("links"), JObject).GetValue("next"), JObject).GetValue("href").Value(Of String) = String.Empty) Then
                                lNextPageUrl = DirectCast(DirectCast(lItemsJson.GetValue("links"), JObject).GetValue("next"), JObject).GetValue("href").Value(Of String)
                            Else
                                Exit Do
                            End If
                        Else
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop

            Return lReturnValue
        End Function

        Private Shared Function GetAppStreamName(ByVal pAppIdentifier As AppIdentifier) As String
            Dim lStreamBaggage As AbstractStructure = pAppIdentifier.Meta.Get(Of AbstractStructure)("stream")

            If lStreamBaggage Is Nothing Then
                Return String.Empty
            Else
                Return lStreamBaggage.Get(Of String)("name")
            End If
        End Function

        'GESTIONE DELLE CONNESSIONI
        ''' <summary>
        ''' Connect to a Qlik Sense Business app.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function ConnectToApp(ByVal pDatasource As QlikSenseSaasAppDatasource) As QlikSenseAppConnector
            Dim lSession As SessionToken = Nothing
            Dim lSessionName As String = String.Empty
            Dim lLocation As QcsLocation = Nothing
            Dim lApp As App = Nothing
            Dim lAppIdentifier As AppIdentifier = Nothing
            Dim lWebBrowser As WebBrowser = Nothing

            'Lock.
            Lock.EnterWriteLock()

            ' The write lock spans location lookup, session creation and browser setup. It is
            ' released before the connector is built, and exceptions propagate unwrapped.
            Try
                'Get the location.
                lLocation = GetLocation(pDatasource.Url,
                                        pDatasource.ApiKey)

                'Create a new app identifier.
                lAppIdentifier = New AppIdentifier With {
                                     .AppId = pDatasource.AppId
                                 }

                'Create a session name.
                lSessionName = "mdsession_" & Guid.NewGuid.ToString

                'Generate a session token to permit the identification of the current session.
                lSession = SessionToken.Custom(lSessionName)

                'Connect to the Qlik Sense application.
                lApp = lLocation.App(lAppIdentifier.AppId, lSession, False)

                'Create a new WebBrowser to permit the rendering of Qlik Sense objects.
                lWebBrowser = WebBrowser.CreateInstance

                ' The browser authenticates with the same API key as the engine connection.
                lWebBrowser.SetHttpHeader(New WebBrowserHttpHeader("Authorization", "Bearer " & pDatasource.ApiKey))

                ' Carries the same name as the engine session token, so browser requests and the
                ' engine connection share one session identifier.
                lWebBrowser.SetHttpHeader(New WebBrowserHttpHeader("X-Qlik-Session", lSessionName))

            Finally
                Lock.ExitWriteLock()
            End Try

            'Return a new app connector.
            Return New QlikSenseAppConnector(pDatasource,
                                             lApp,
                                             lAppIdentifier,
                                             New QlikSenseLocation(lLocation, pDatasource.Url),
                                             Nothing,
                                             lWebBrowser)
        End Function
#End Region
    End Class

End Namespace
