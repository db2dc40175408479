' Wraps a remote HTTP API in typed calls. Each public method builds an ApiRequest holding a server
' method name, an HTTP verb, an optional body and query parameters, and sends it through
' PerformRequest. The resulting ApiResponse then goes to EvaluateResponse. PerformRequest turns
' the request into a URL of the form ServiceUrl/?Method=Name&key=value, attaches an access-key
' header or a Basic credential header depending on which constructor built the instance, and sends
' it synchronously. It then deserializes the body through InteropContext, and EvaluateResponse
' raises ApiException for server-side errors or returns the content typed as the caller expects.
' Across calls the instance shares only the connection and credential values fixed at construction
' plus the settable Timeout; every call creates and disposes its own HttpClient.
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Web
Imports QuabeTor.Interop

''' <summary>
''' Client for one service endpoint with one fixed set of credentials; none of the credential fields
''' can change after construction, so a different login needs a new instance.
''' </summary>
Public Class ApiConnector

    ''' <summary>
    ''' Selects which header PerformRequest adds to every request; the choice is made once, by which
    ''' constructor is used.
    ''' </summary>
    Private Enum ApiConnectorAuthenticationType

        ''' <summary>
        ''' Zero is also the value the AuthenticationType property starts with, so the access-key
        ''' path is the default before a constructor assigns anything.
        ''' </summary>
        AccessKey = 0
        UsernameAndPassword

    End Enum

#Region " Constructor "

    ''' <summary>
    ''' Builds a connector that authenticates every call with a single access key sent as a custom
    ''' request header.
    ''' </summary>
    Public Sub New(pServiceUrl As String, pAccessKey As String)

        MyBase.New()

        ' Assigns a process-wide static callback rather than a per-instance setting, so it governs
        ' certificate checks for the whole application. It accepts a server certificate only when
        ' the SSL stack reported no policy errors at all.
        ServicePointManager.ServerCertificateValidationCallback =
            Function(pSender As Object, pCertificate As System.Security.Cryptography.X509Certificates.X509Certificate, pChain As System.Security.Cryptography.X509Certificates.X509Chain, pPolicyErrors As System.Net.Security.SslPolicyErrors) pPolicyErrors = System.Net.Security.SslPolicyErrors.None

        ' Private ReadOnly auto-properties can only be set here, through their generated
        ' underscore backing fields; outside the constructors they keep these values for the
        ' instance's lifetime.
        _ServiceUrl = pServiceUrl
        _AuthenticationType = ApiConnectorAuthenticationType.AccessKey
        _AccessKey = pAccessKey

    End Sub

    ''' <summary>
    ''' Builds a connector that sends the username and password Base64-encoded in a Basic header on
    ''' every call. It leaves the certificate callback untouched.
    ''' </summary>
    Public Sub New(pServiceUrl As String, pUsername As String, pPassword As String)

        MyBase.New()

        _ServiceUrl = pServiceUrl
        _AuthenticationType = ApiConnectorAuthenticationType.UsernameAndPassword
        _Username = pUsername
        _Password = pPassword

    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Read at the start of each PerformRequest and copied onto that call's HttpClient, so a change
    ''' affects only later calls. A request running longer than this fails with a cancellation
    ''' error.
    ''' </summary>
    Public Property Timeout As TimeSpan = TimeSpan.FromSeconds(30)

    ''' <summary>
    ''' Base address that PerformRequest prefixes to "/?Method=..."; it is used as given, so a
    ''' trailing slash here produces a double slash in the URL.
    ''' </summary>
    Private ReadOnly Property ServiceUrl As String = String.Empty

    ''' <summary>
    ''' Decides in PerformRequest whether AccessKey or Username and Password are sent; the other
    ''' credential fields stay empty strings.
    ''' </summary>
    Private ReadOnly Property AuthenticationType As ApiConnectorAuthenticationType = ApiConnectorAuthenticationType.AccessKey
    Private ReadOnly Property AccessKey As String = String.Empty
    Private ReadOnly Property Username As String = String.Empty
    Private ReadOnly Property Password As String = String.Empty

#End Region

#Region " Methods "

    ''' <summary>
    ''' Sends one request and blocks until the body is read, returning an ApiResponse whose Success
    ''' flag is False only when the body deserializes to an ExceptionStructure. HTTP failures do not
    ''' produce a response object; they throw before deserialization. The two timestamps it records
    ''' bracket the whole call, from before the URL is built to after deserialization.
    ''' </summary>
    Friend Function PerformRequest(pRequest As ApiRequest) As ApiResponse

        Dim newClientHandler As HttpClientHandler = Nothing
        Dim newGETParameters As String = String.Empty
        Dim newResponse As String = String.Empty
        Dim newUrl As String = String.Empty
        ' Taken in UTC before any work, so the start time stored on the response includes URL
        ' building and connection time.
        Dim newApiCallTimestamp As DateTime = DateTime.UtcNow
        Dim newHttpResponseMessage As HttpResponseMessage = Nothing

        Dim newInteropObject As IInteropObject = Nothing

        'Create the GET parameters
        For Each keyValuePair In pRequest.QueryParameters
            ' Every pair, including the first, gets a leading "&" because PerformRequest appends
            ' these after "?Method=...". Only values are URL-encoded; keys and the method name are
            ' inserted raw. Example: Id=1 and NamePattern="a b" give "&Id=1&NamePattern=a+b".
            newGETParameters &= "&" & keyValuePair.Key & "=" & HttpUtility.UrlEncode(keyValuePair.Value)
        Next

        'Build the request
        Try

            ' A fresh handler per call; disposing the HttpClient at the end of the Using block
            ' disposes this handler with it, so no connections are reused between calls.
            newClientHandler = New HttpClientHandler()
            ' Keeps the process's Windows credentials from being sent, so only the header added
            ' below identifies the caller.
            newClientHandler.UseDefaultCredentials = False
            newClientHandler.PreAuthenticate = True

            ' Example: ServiceUrl "X", method "GetReport" and one Id parameter give
            ' "X/?Method=GetReport&Id=<guid>". Without query parameters the URL ends right after
            ' the method name.
            newUrl = Me.ServiceUrl & "/?Method=" & pRequest.ApiMethod & newGETParameters

            'Instance and call the API
            Using newClient As New HttpClient(newClientHandler)

                'Set the timeout
                newClient.Timeout = Me.Timeout

                'Create the header and authenticate
                Select Case Me.AuthenticationType

                    ' The access key travels as a custom header on this client's default headers,
                    ' so it is attached to whichever verb is sent below.
                    Case ApiConnectorAuthenticationType.AccessKey
                        newClient.DefaultRequestHeaders.Add("QuabeTorAccessKey", Me.AccessKey)

                    Case ApiConnectorAuthenticationType.UsernameAndPassword
                        ' Encodes "username:password" as UTF-8 and then Base64. Example: username
                        ' "a" and password "b" become "YTpi", sent as "Basic YTpi". A colon inside
                        ' the username would shift the split point for whoever decodes it.
                        newClient.DefaultRequestHeaders.Add("Authentication", "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(Me.Username & ":" & Me.Password)))

                End Select

                'Execute the request according the specified HTTP method
                Select Case pRequest.HttpMethod.ToUpper

                    Case "DELETE"
                        ' Each call blocks on .Result instead of awaiting, so network errors and
                        ' timeouts arrive wrapped in an AggregateException rather than as the
                        ' inner exception.
                        newHttpResponseMessage = newClient.DeleteAsync(newUrl).Result

                    Case "GET"
                        newHttpResponseMessage = newClient.GetAsync(newUrl).Result

                    Case "POST"
                        ' The POST body is sent as a StringContent with its default text/plain
                        ' UTF-8 encoding. An empty POSTData still produces a POST with an empty
                        ' body.
                        newHttpResponseMessage = newClient.PostAsync(newUrl, New StringContent(pRequest.POSTData)).Result

                End Select

                'Evaluate the HTTP status code
                Select Case newHttpResponseMessage.StatusCode

                    Case HttpStatusCode.OK
                        'Expected result -> Do nothing here

                    Case HttpStatusCode.Unauthorized
                        ' A 401 gets its own fixed message, while every other non-OK code is
                        ' reported by its enum name, for example "NotFound" or
                        ' "InternalServerError".
                        Throw New Exception("The authorization failed!")

                    Case Else
                        Throw New Exception($"The server responded with HTTP code '{newHttpResponseMessage.StatusCode.ToString}'.")

                End Select

                'Read the respone
                newResponse = newHttpResponseMessage.Content.ReadAsStringAsync.Result

            End Using

        Catch ex As Exception
            Throw

        End Try

        'Deserialize the result
        'Note: We ignore @newResult.Success = False at this place and let the caller of this function evaluate the value.
        '      In this way the caller has the freedom to either throw a guided exception (ApiException with message provided by the interop object)
        '      or to handle the exception information manually.
        newInteropObject = InteropContext.Deserialize(newResponse)

        ' A server-side error comes back with HTTP 200 and is recognised only by its deserialized
        ' type. In that case the structure goes into the exception slot and the content slot stays
        ' Nothing; for every other type the mapping is reversed.
        If TypeOf newInteropObject Is ExceptionStructure Then
            'Exception
            Return New ApiResponse(False,
                                   newUrl,
                                   pRequest.ApiMethod,
                                   pRequest.HttpMethod,
                                   pRequest.POSTData,
                                   newApiCallTimestamp,
                                   newResponse,
                                   Nothing,
                                   newInteropObject,
                                   DateTime.UtcNow)

        Else
            'Success or not success
            Return New ApiResponse(True,
                                   newUrl,
                                   pRequest.ApiMethod,
                                   pRequest.HttpMethod,
                                   pRequest.POSTData,
                                   newApiCallTimestamp,
                                   newResponse,
                                   newInteropObject,
                                   Nothing,
                                   DateTime.UtcNow)
        End If

    End Function

    ''' <summary>
    ''' Posts the serialized root entity as the request body; no query parameters are added beyond
    ''' the method name.
    ''' </summary>
    Public Sub Persist(pRootEntityStructure As RootEntityStructure)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("Persist", "POST", pRootEntityStructure.Serialize)
        ' The result is discarded and only checked, so a server-side error surfaces as an
        ' ApiException.
        EvaluateResponse(Of IInteropObject)(PerformRequest(newRequest))

    End Sub

    ''' <summary>
    ''' The Id goes in the query string because the DELETE carries no body.
    ''' </summary>
    Public Sub Delete(pId As Guid)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("Delete", "DELETE", String.Empty)
        newRequest.QueryParameters.Add("Id", pId.ToString)
        EvaluateResponse(Of IInteropObject)(PerformRequest(newRequest))

    End Sub

    ''' <summary>
    ''' Returns the single alert for the id. If the server answers with another structure type, it
    ''' is still cast to AlertStructure.
    ''' </summary>
    Public Function GetAlert(pId As Guid) As AlertStructure

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetAlert", "GET", String.Empty)
        newRequest.QueryParameters.Add("Id", pId.ToString)
        Return EvaluateResponse(Of AlertStructure)(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Each filter is sent only when given: an empty pattern or a Nothing entity leaves its key out
    ''' entirely. With no filters, the URL carries only the method name.
    ''' </summary>
    Public Function GetAlerts(Optional pNamePattern As String = "", Optional pUser As UserStructure = Nothing, Optional pWorkspace As WorkspaceStructure = Nothing, Optional pDatasource As DatasourceStructure = Nothing) As InteropStructureCollection(Of AlertStructure)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetAlerts", "GET", String.Empty)

        With newRequest.QueryParameters

            If pNamePattern <> String.Empty Then .Add("NamePattern", pNamePattern)
            If pUser IsNot Nothing Then .Add("UserId", pUser.Id.ToString)
            If pWorkspace IsNot Nothing Then .Add("WorkspaceId", pWorkspace.Id.ToString)
            If pDatasource IsNot Nothing Then .Add("DatasourceId", pDatasource.Id.ToString)

        End With

        Return EvaluateResponse(Of InteropStructureCollection(Of AlertStructure))(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' pWorkspace must not be Nothing, since its Id is read unconditionally.
    ''' </summary>
    Public Function GetAuthorizations(pWorkspace As WorkspaceStructure) As InteropStructureCollection(Of AuthorizationStructure)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetAuthorizations", "GET", String.Empty)
        newRequest.QueryParameters.Add("WorkspaceId", pWorkspace.Id.ToString)
        Return EvaluateResponse(Of InteropStructureCollection(Of AuthorizationStructure))(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' The default &amp;HFF acts as a marker for "no permission filter". Only when another value is
    ''' passed is the Permission parameter added, as its numeric value; for example, a permission
    ''' with value 2 sends "Permission=2". User and workspace are required and must not be Nothing.
    ''' </summary>
    Public Function GetEffectiveDatasourceAuthorizations(pUser As UserStructure,
                                                         pWorkspace As WorkspaceStructure,
                                                         Optional pDatasource As DatasourceStructure = Nothing,
                                                         Optional pPermission As DatasourceAuthorizationStructure.DatasourcePermission = &HFF) As InteropStructureCollection(Of EffectiveDatasourceAuthorizationStructure)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetEffectiveDatasourceAuthorizations", "GET", String.Empty)

        With newRequest.QueryParameters

            .Add("UserId", pUser.Id.ToString)
            .Add("WorkspaceId", pWorkspace.Id.ToString)
            If pDatasource IsNot Nothing Then .Add("DatasourceId", pDatasource.Id.ToString)
            If pPermission <> &HFF Then .Add("Permission", Convert.ToByte(pPermission).ToString)

        End With

        Return EvaluateResponse(Of InteropStructureCollection(Of EffectiveDatasourceAuthorizationStructure))(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Mirrors the datasource variant: the &amp;HFF default omits Permission, ReportId is optional,
    ''' and user and workspace must be non-Nothing.
    ''' </summary>
    Public Function GetEffectiveReportAuthorizations(pUser As UserStructure,
                                                     pWorkspace As WorkspaceStructure,
                                                     Optional pReport As ReportStructure = Nothing,
                                                     Optional pPermission As ReportAuthorizationStructure.ReportPermission = &HFF) As InteropStructureCollection(Of EffectiveReportAuthorizationStructure)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetEffectiveReportAuthorizations", "GET", String.Empty)

        With newRequest.QueryParameters

            .Add("UserId", pUser.Id.ToString)
            .Add("WorkspaceId", pWorkspace.Id.ToString)
            If pReport IsNot Nothing Then .Add("ReportId", pReport.Id.ToString)
            If pPermission <> &HFF Then .Add("Permission", Convert.ToByte(pPermission).ToString)

        End With

        Return EvaluateResponse(Of InteropStructureCollection(Of EffectiveReportAuthorizationStructure))(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Takes no parameters; the configuration returned depends only on the server and the
    ''' credentials in use.
    ''' </summary>
    Public Function GetBackupConfiguration() As BackupConfigurationStructure

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetBackupConfiguration", "GET", String.Empty)
        Return EvaluateResponse(Of BackupConfigurationStructure)(PerformRequest(newRequest))

    End Function

    Public Function GetDataExchangeConfiguration() As DataExchangeConfigurationStructure

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetDataExchangeConfiguration", "GET", String.Empty)
        Return EvaluateResponse(Of DataExchangeConfigurationStructure)(PerformRequest(newRequest))

    End Function

    Public Function GetDatasource(pId As Guid) As DatasourceStructure

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetDatasource", "GET", String.Empty)
        newRequest.QueryParameters.Add("Id", pId.ToString)
        Return EvaluateResponse(Of DatasourceStructure)(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Same optional-filter rule as GetAlerts: an empty pattern or a Nothing workspace is simply
    ''' not sent.
    ''' </summary>
    Public Function GetDatasources(Optional pNamePattern As String = "", Optional pWorkspace As WorkspaceStructure = Nothing) As InteropStructureCollection(Of DatasourceStructure)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetDatasources", "GET", String.Empty)

        With newRequest.QueryParameters

            If pNamePattern <> String.Empty Then .Add("NamePattern", pNamePattern)
            If pWorkspace IsNot Nothing Then .Add("WorkspaceId", pWorkspace.Id.ToString)

        End With

        Return EvaluateResponse(Of InteropStructureCollection(Of DatasourceStructure))(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Sent as a POST with an empty body; the id travels in the query string.
    ''' </summary>
    Public Sub RebuildDatasourceCache(pDatasourceId As Guid)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("RebuildDatasourceCache", "POST", String.Empty)
        newRequest.QueryParameters.Add("DatasourceId", pDatasourceId.ToString)
        EvaluateResponse(Of IInteropObject)(PerformRequest(newRequest))

    End Sub

    ''' <summary>
    ''' Only the entity's Id is sent, not its serialized content, so the answer reflects the
    ''' server's stored state and not unsaved local changes. Each returned GuidStructure wraps one
    ''' id.
    ''' </summary>
    Public Function GetRequiredDatasources(pEntity As RootEntityStructure) As InteropStructureCollection(Of GuidStructure)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetRequiredDatasources", "GET", String.Empty)
        newRequest.QueryParameters.Add("Id", pEntity.Id.ToString)
        Return EvaluateResponse(Of InteropStructureCollection(Of GuidStructure))(PerformRequest(newRequest))

    End Function

    Public Function GetDeploymentConfiguration() As DeploymentConfigurationStructure

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetDeploymentConfiguration", "GET", String.Empty)
        Return EvaluateResponse(Of DeploymentConfigurationStructure)(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' All three values go into the query string, so long descriptions lengthen the URL. UrlEncode
    ''' in PerformRequest escapes their special characters.
    ''' </summary>
    Public Function DeployWorkspaceContent(pWorkspaceId As Guid,
                                           pName As String,
                                           pDescription As String) As LocalizedDeploymentResultStructure

        Dim newRequest As ApiRequest = Nothing

        newRequest = New ApiRequest("DeployWorkspaceContent", "POST", String.Empty)
        newRequest.QueryParameters.Add("WorkspaceId", pWorkspaceId.ToString)
        newRequest.QueryParameters.Add("Name", pName)
        newRequest.QueryParameters.Add("Description", pDescription)

        Return EvaluateResponse(Of LocalizedDeploymentResultStructure)(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Deploys the given entity ids to another host. The ParamArray can be empty; in that case
    ''' EntityIds is sent as an empty value rather than being left out.
    ''' </summary>
    Public Function DeploySelectedWorkspaceContent(pWorkspaceId As Guid,
                                                   pHost As String,
                                                   pPort As String,
                                                   pProtocol As WebProtocol,
                                                   ParamArray pEntityIds() As Guid) As LocalizedDeploymentResultStructure

        Dim newRequest As ApiRequest
        Dim newEntitys As New List(Of String)

        newRequest = New ApiRequest("DeploySelectedWorkspaceContent", "POST", String.Empty)

        With newRequest.QueryParameters

            .Add("WorkspaceId", pWorkspaceId.ToString)
            .Add("Host", pHost)
            ' pPort is already a string, so the ToString call returns it unchanged.
            .Add("Port", pPort.ToString)
            ' An enum's ToString gives the member name, not its number, so the server receives the
            ' protocol's name.
            .Add("Protocol", pProtocol.ToString)
            ' The target server is reached with this connector's own access key.
            .Add("AccessKey", Me.AccessKey)

            For Each newEntity In pEntityIds
                newEntitys.Add(newEntity.ToString)
            Next

            ' Ids are joined with commas into one parameter, and UrlEncode in PerformRequest then
            ' escapes each comma as "%2c". Example: two ids become "id1,id2" before encoding.
            .Add("EntityIds", String.Join(",", newEntitys))

        End With

        Return EvaluateResponse(Of LocalizedDeploymentResultStructure)(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Only the name pattern can filter; an empty pattern sends no filter.
    ''' </summary>
    Public Function GetEMailServers(Optional pNamePattern As String = "") As InteropStructureCollection(Of EMailServerStructure)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetEMailServers", "GET", String.Empty)
        With newRequest.QueryParameters
            If pNamePattern <> String.Empty Then .Add("NamePattern", pNamePattern)
        End With

        Return EvaluateResponse(Of InteropStructureCollection(Of EMailServerStructure))(PerformRequest(newRequest))

    End Function

    Public Function GetLanguages() As InteropStructureCollection(Of LanguageStructure)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetLanguages", "GET", String.Empty)
        Return EvaluateResponse(Of InteropStructureCollection(Of LanguageStructure))(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Lists the apps reachable through one datasource, identified by the DatasourceId query
    ''' parameter.
    ''' </summary>
    Public Function GetQlikSenseApps(pDatasourceId As Guid) As InteropStructureCollection(Of QlikSenseAppStructure)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetQlikSenseApps", "GET", String.Empty)
        newRequest.QueryParameters.Add("DatasourceId", pDatasourceId.ToString)
        Return EvaluateResponse(Of InteropStructureCollection(Of QlikSenseAppStructure))(PerformRequest(newRequest))

    End Function

    Public Function GetReport(pId As Guid) As ReportStructure

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetReport", "GET", String.Empty)
        newRequest.QueryParameters.Add("Id", pId.ToString)
        Return EvaluateResponse(Of ReportStructure)(PerformRequest(newRequest))

    End Function


    ''' <summary>
    ''' Same optional-filter rule as GetAlerts: an empty pattern or a Nothing workspace is simply
    ''' not sent.
    ''' </summary>
    Public Function GetReports(Optional pNamePattern As String = "", Optional pWorkspace As WorkspaceStructure = Nothing) As InteropStructureCollection(Of ReportStructure)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetReports", "GET", String.Empty)

        With newRequest.QueryParameters

            If pNamePattern <> String.Empty Then .Add("NamePattern", pNamePattern)
            If pWorkspace IsNot Nothing Then .Add("WorkspaceId", pWorkspace.Id.ToString)

        End With

        Return EvaluateResponse(Of InteropStructureCollection(Of ReportStructure))(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Unwraps each returned FileTypeStructure to its plain FileType value. The result is copied
    ''' into an array, so later changes to the server's answer or to the internal list do not affect
    ''' the caller.
    ''' </summary>
    Public Function GetReportSupportedFileTypes(pReportId As Guid) As IEnumerable(Of FileType)

        Dim newRequest As ApiRequest = Nothing
        Dim newResult As New List(Of FileType)

        Dim newFileTypeStructureCollection As InteropStructureCollection(Of FileTypeStructure) = Nothing

        newRequest = New ApiRequest("GetReportSupportedFileTypes", "GET", String.Empty)
        newRequest.QueryParameters.Add("ReportId", pReportId.ToString)
        newFileTypeStructureCollection = EvaluateResponse(Of InteropStructureCollection(Of FileTypeStructure))(PerformRequest(newRequest))
        For Each newFileTypeStructure In newFileTypeStructureCollection
            newResult.Add(newFileTypeStructure.Value)
        Next

        Return newResult.ToArray

    End Function

    ''' <summary>
    ''' Both ids are sent even when one is Guid.Empty, unlike GetRequestExecutionStatus, which
    ''' leaves the empty id out.
    ''' </summary>
    Public Function GetSelfServiceReports(pUserId As Guid, pWorkspaceId As Guid) As InteropStructureCollection(Of ReportStructure)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetSelfServiceReports", "GET", String.Empty)
        newRequest.QueryParameters.Add("UserId", pUserId.ToString)
        newRequest.QueryParameters.Add("WorkspaceId", pWorkspaceId.ToString)
        Return EvaluateResponse(Of InteropStructureCollection(Of ReportStructure))(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Both id sequences are enumerated once each and turned into comma-joined strings. They are
    ''' sent as two separate parameters in the order given, and the code does not compare their
    ''' lengths. An empty sequence sends an empty value.
    ''' </summary>
    Public Sub CopyReport(pReportId As Guid, pTargetWorkspaceId As Guid, pTargetReportName As String, pOldDatasourceIds As IEnumerable(Of Guid), pNewDatasourceIds As IEnumerable(Of Guid))

        Dim newRequest As ApiRequest = Nothing
        Dim newOldDatasourceIds As New List(Of String)
        Dim newNewDatasourceIds As New List(Of String)

        For Each newOldDatasourceId In pOldDatasourceIds
            newOldDatasourceIds.Add(newOldDatasourceId.ToString)
        Next

        For Each newNewDatasourceId In pNewDatasourceIds
            newNewDatasourceIds.Add(newNewDatasourceId.ToString)
        Next

        newRequest = New ApiRequest("CopyReport", "POST", String.Empty)
        newRequest.QueryParameters.Add("Id", pReportId.ToString)
        newRequest.QueryParameters.Add("TargetWorkspaceId", pTargetWorkspaceId.ToString)
        newRequest.QueryParameters.Add("TargetReportName", pTargetReportName)
        newRequest.QueryParameters.Add("OldDatasourceIds", String.Join(",", newOldDatasourceIds))
        newRequest.QueryParameters.Add("NewDatasourceIds", String.Join(",", newNewDatasourceIds))
        EvaluateResponse(Of IInteropObject)(PerformRequest(newRequest))

    End Sub

    ''' <summary>
    ''' Fetches one request record by id; an unknown id surfaces as an ApiException if the server
    ''' answers with an ExceptionStructure.
    ''' </summary>
    Public Function GetRequest(pId As Guid) As RequestStructure

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetRequest", "GET", String.Empty)
        newRequest.QueryParameters.Add("Id", pId.ToString)
        Return EvaluateResponse(Of RequestStructure)(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Guid.Empty acts as "no id": the RequestId parameter is left out entirely and the server
    ''' decides what status to report.
    ''' </summary>
    Public Function GetRequestExecutionStatus(pRequestId As Guid) As ExecutionStatusStructure

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetRequestExecutionStatus", "GET", String.Empty)

        With newRequest.QueryParameters

            If pRequestId <> Guid.Empty Then
                .Add("RequestId", pRequestId.ToString)
            End If

        End With

        Return EvaluateResponse(Of ExecutionStatusStructure)(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Same optional-filter rule as GetAlerts: an empty pattern or a Nothing user or workspace is
    ''' simply not sent.
    ''' </summary>
    Public Function GetSubscriptions(Optional pNamePattern As String = "",
                                     Optional pUser As UserStructure = Nothing,
                                     Optional pWorkspace As WorkspaceStructure = Nothing) As InteropStructureCollection(Of SubscriptionStructure)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetSubscriptions", "GET", String.Empty)

        With newRequest.QueryParameters

            If pNamePattern <> String.Empty Then .Add("NamePattern", pNamePattern)
            If pUser IsNot Nothing Then .Add("UserId", pUser.Id.ToString)
            If pWorkspace IsNot Nothing Then .Add("WorkspaceId", pWorkspace.Id.ToString)

        End With

        Return EvaluateResponse(Of InteropStructureCollection(Of SubscriptionStructure))(PerformRequest(newRequest))

    End Function

    Public Function GetTask(pId As Guid) As TaskStructure

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetTask", "GET", String.Empty)
        newRequest.QueryParameters.Add("Id", pId.ToString)
        Return EvaluateResponse(Of TaskStructure)(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Same optional-filter rule as GetAlerts: an empty pattern or a Nothing workspace is simply
    ''' not sent.
    ''' </summary>
    Public Function GetTasks(Optional pNamePattern As String = "", Optional pWorkspace As WorkspaceStructure = Nothing) As InteropStructureCollection(Of TaskStructure)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetTasks", "GET", String.Empty)

        With newRequest.QueryParameters

            If pNamePattern <> String.Empty Then .Add("NamePattern", pNamePattern)
            If pWorkspace IsNot Nothing Then .Add("WorkspaceId", pWorkspace.Id.ToString)

        End With

        Return EvaluateResponse(Of InteropStructureCollection(Of TaskStructure))(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Builds the same comma-joined old and new datasource id lists as CopyReport, plus a flag for
    ''' the execution plans.
    ''' </summary>
    Public Sub CopyTask(pTaskId As Guid, pTargetWorkspaceId As Guid, pTargetTaskName As String, pOldDatasourceIds As IEnumerable(Of Guid), pNewDatasourceIds As IEnumerable(Of Guid), pKeepExecutionPlans As Boolean)

        Dim newRequest As ApiRequest = Nothing
        Dim newOldDatasourceIds As New List(Of String)
        Dim newNewDatasourceIds As New List(Of String)

        For Each newOldDatasourceId In pOldDatasourceIds
            newOldDatasourceIds.Add(newOldDatasourceId.ToString)
        Next

        For Each newNewDatasourceId In pNewDatasourceIds
            newNewDatasourceIds.Add(newNewDatasourceId.ToString)
        Next

        newRequest = New ApiRequest("CopyTask", "POST", String.Empty)
        newRequest.QueryParameters.Add("Id", pTaskId.ToString)
        newRequest.QueryParameters.Add("TargetWorkspaceId", pTargetWorkspaceId.ToString)
        newRequest.QueryParameters.Add("TargetTaskName", pTargetTaskName)
        newRequest.QueryParameters.Add("OldDatasourceIds", String.Join(",", newOldDatasourceIds))
        newRequest.QueryParameters.Add("NewDatasourceIds", String.Join(",", newNewDatasourceIds))
        ' Boolean.ToString sends "True" or "False" with a capital first letter.
        newRequest.QueryParameters.Add("KeepExecutionPlans", pKeepExecutionPlans.ToString)
        EvaluateResponse(Of IInteropObject)(PerformRequest(newRequest))

    End Sub

    ''' <summary>
    ''' Despite the name, this method blocks like every other call until the server answers. It
    ''' returns only the Guid wrapped in the server's GuidStructure, which can then be passed to
    ''' GetRequestExecutionStatus.
    ''' </summary>
    Public Function ExecuteTaskAsync(pTaskId As Guid) As Guid

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("ExecuteTaskAsync", "POST", String.Empty)
        newRequest.QueryParameters.Add("TaskId", pTaskId.ToString)
        Return EvaluateResponse(Of GuidStructure)(PerformRequest(newRequest)).Value

    End Function

    ''' <summary>
    ''' Sends no parameters, so the user returned is the one the server links to this connector's
    ''' header credentials.
    ''' </summary>
    Public Function GetAuthenticatedUser() As UserStructure

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetAuthenticatedUser", "GET", String.Empty)

        Return EvaluateResponse(Of UserStructure)(PerformRequest(newRequest))

    End Function

    Public Function GetUser(pId As Guid) As UserStructure

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetUser", "GET", String.Empty)
        newRequest.QueryParameters.Add("Id", pId.ToString)
        Return EvaluateResponse(Of UserStructure)(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Each of the four filters is sent only when non-empty. The email argument goes out under the
    ''' key "EMailAddressPattern".
    ''' </summary>
    Public Function GetUsers(Optional pNamePattern As String = "",
                             Optional pEMailAddress As String = "",
                             Optional pCustomUsername As String = "",
                             Optional pWindowsAccountName As String = "") As InteropStructureCollection(Of UserStructure)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetUsers", "GET", String.Empty)

        With newRequest.QueryParameters

            If pNamePattern <> String.Empty Then .Add("NamePattern", pNamePattern)
            If pEMailAddress <> String.Empty Then .Add("EMailAddressPattern", pEMailAddress)
            If pCustomUsername <> String.Empty Then .Add("CustomUsername", pCustomUsername)
            If pWindowsAccountName <> String.Empty Then .Add("WindowsAccountName", pWindowsAccountName)

        End With

        Return EvaluateResponse(Of InteropStructureCollection(Of UserStructure))(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Only the name pattern can filter; an empty pattern sends no filter.
    ''' </summary>
    Public Function GetUserGroups(Optional pNamePattern As String = "") As InteropStructureCollection(Of UserGroupStructure)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetUserGroups", "GET", String.Empty)

        With newRequest.QueryParameters

            If pNamePattern <> String.Empty Then .Add("NamePattern", pNamePattern)

        End With

        Return EvaluateResponse(Of InteropStructureCollection(Of UserGroupStructure))(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Fetches one workspace by id; its Id can feed the workspace filters of the list methods.
    ''' </summary>
    Public Function GetWorkspace(pId As Guid) As WorkspaceStructure

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetWorkspace", "GET", String.Empty)
        newRequest.QueryParameters.Add("Id", pId.ToString)
        Return EvaluateResponse(Of WorkspaceStructure)(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Only the name pattern can filter; an empty pattern sends no filter.
    ''' </summary>
    Public Function GetWorkspaces(Optional pNamePattern As String = "") As InteropStructureCollection(Of WorkspaceStructure)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("GetWorkspaces", "GET", String.Empty)

        With newRequest.QueryParameters

            If pNamePattern <> String.Empty Then .Add("NamePattern", pNamePattern)

        End With

        Return EvaluateResponse(Of InteropStructureCollection(Of WorkspaceStructure))(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Both the source id and the new name are query parameters; the POST body stays empty.
    ''' </summary>
    Public Sub CopyWorkspace(pWorkspaceId As Guid, pCopiedWorkspaceName As String)

        Dim newRequest As ApiRequest = Nothing
        newRequest = New ApiRequest("CopyWorkspace", "POST", String.Empty)
        newRequest.QueryParameters.Add("Id", pWorkspaceId.ToString)
        newRequest.QueryParameters.Add("CopiedWorkspaceName", pCopiedWorkspaceName)
        EvaluateResponse(Of IInteropObject)(PerformRequest(newRequest))

    End Sub

    ''' <summary>
    ''' Both values travel in the query string of an empty-bodied POST.
    ''' </summary>
    Public Sub PatchAppId(ByVal pDatasourceId As Guid, ByVal pAppId As String)

        Dim newRequest As ApiRequest = Nothing

        newRequest = New ApiRequest("PatchAppId", "POST", String.Empty)
        newRequest.QueryParameters.Add("DatasourceId", pDatasourceId.ToString)
        newRequest.QueryParameters.Add("AppId", pAppId)

        ' The response goes straight from PerformRequest without EvaluateResponse, so non-OK HTTP
        ' codes still throw, but an ExceptionStructure returned with HTTP 200 is dropped without
        ' raising ApiException.
        PerformRequest(newRequest)

    End Sub

    ''' <summary>
    ''' Lets callers reach server methods that have no typed wrapper here. The verb is upper-cased
    ''' before the request is built, and the raw deserialized object is returned.
    ''' </summary>
    Public Function PerformCustomCall(pMethodName As String, pHttpMethod As String, pPOSTData As String, ParamArray pQueryParameters() As Tuple(Of String, String)) As IInteropObject

        Dim newRequest As ApiRequest = Nothing

        newRequest = New ApiRequest(pMethodName, pHttpMethod.ToUpper, pPOSTData)
        For Each newQueryParameter In pQueryParameters
            ' Assigns through the indexer instead of Add, so a parameter name given twice keeps
            ' the last value rather than appearing twice.
            newRequest.QueryParameters(newQueryParameter.Item1) = newQueryParameter.Item2
        Next

        Return EvaluateResponse(Of IInteropObject)(PerformRequest(newRequest))

    End Function

    ''' <summary>
    ''' Single point where server-reported errors become exceptions for the typed methods. The
    ''' ApiException is built from the whole response, so the URL, timings and raw body travel with
    ''' it.
    ''' </summary>
    Private Function EvaluateResponse(Of TContent As IInteropObject)(pResponse As ApiResponse) As TContent

        If Not pResponse.Success Then
            Throw New ApiException(pResponse)
        Else
            ' The content is returned as TContent, so the type argument a caller supplies must
            ' match the structure the server actually sends for that method.
            Return pResponse.Content
        End If

    End Function

#End Region

End Class
