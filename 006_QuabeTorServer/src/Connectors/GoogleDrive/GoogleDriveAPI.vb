' Wraps the Google Drive v3 REST API for a service account, and optionally for a user the service
' account acts as, with the DTO classes its JSON responses are read into. GetAccessToken signs a
' JWT with the account's RSA key, exchanges it for a bearer token and caches the token in a
' dictionary shared by every instance. Every API call then goes through MakeRequest, which fetches
' that token, and MakeRequestAndParse, which turns the response body into a DTO. The higher-level
' methods build Drive search queries or metadata bodies on top of those two. Two shared locks
' serialise token fetching and folder creation across all instances.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Security.Claims
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.OpenSsl
Imports Org.BouncyCastle.Security
Imports QuabeTor.Server.Threading
Imports Microsoft.IdentityModel.Tokens
Imports System.IdentityModel.Tokens.Jwt

Namespace Connectors.GoogleDrive

    Public Class GoogleDriveConnector

        ''' <summary>
        ''' PEM text of the RSA private key; GetAccessToken parses it again each time a new token is
        ''' needed.
        ''' </summary>
        Private ReadOnly Property PrivateKey As String
        Private ReadOnly Property ServiceAccountEmail As String
        Private ReadOnly Property DelegatedAccountEmail As String
        ''' <summary>
        ''' Each distinct combination of key, service account and delegated user gets its own cache
        ''' entry. The separator keeps the three parts from running together into the same string.
        ''' </summary>
        Private ReadOnly Property TokenCacheKey As String

        ''' <summary>
        ''' Shared by all instances and only read or written while AuthenticationLock is held, so
        ''' the plain Dictionary is never touched concurrently.
        ''' </summary>
        Private Shared ReadOnly Property TokenCache As New Dictionary(Of String, TokenResponse)
        ''' <summary>
        ''' One lock for all cache keys, so fetching a token for any identity blocks token lookups
        ''' for every other identity until it finishes.
        ''' </summary>
        Private Shared ReadOnly Property AuthenticationLock As New Lockable()
        ''' <summary>
        ''' Serialises EnsureFolderExists, so two callers cannot both find a folder missing and each
        ''' create a duplicate with the same name.
        ''' </summary>
        Private Shared ReadOnly Property FolderLock As New Lockable()

        ''' <summary>
        ''' The delegated user is optional. When it is Nothing, tokens act as the service account
        ''' itself and carry no "sub" claim.
        ''' </summary>
        Public Sub New(pPrivateKey As String, pServiceAccountEmail As String, Optional pDelegatedAccountEmail As String = Nothing)
            If String.IsNullOrWhiteSpace(pPrivateKey) Then Throw New ArgumentException($"No {NameOf(pPrivateKey)} passed")
            If String.IsNullOrWhiteSpace(pServiceAccountEmail) Then Throw New ArgumentException($"No {NameOf(pServiceAccountEmail)} passed")

            Me.PrivateKey = pPrivateKey
            Me.ServiceAccountEmail = pServiceAccountEmail
            Me.DelegatedAccountEmail = pDelegatedAccountEmail

            Me.TokenCacheKey = $"{pPrivateKey}☼{pServiceAccountEmail}☼{pDelegatedAccountEmail}"
        End Sub

        ''' <summary>
        ''' Builds a query string such as "q=...&amp;fields=..." from the dictionary. Values are
        ''' URL-encoded but keys are not, so keys must already be URL-safe. A null or empty
        ''' dictionary gives an empty string, which MakeRequest treats as no query string.
        ''' </summary>
        Private Function BuildQueryString(pParameters As Dictionary(Of String, String)) As String
            If pParameters Is Nothing Then Return ""
            If pParameters.Count = 0 Then Return ""

            Return String.Join("&", pParameters.Select(Function(pParameter) $"{pParameter.Key}={UrlEncoder.Default.Encode(pParameter.Value)}"))
        End Function

        ''' <summary>
        ''' Makes a value safe to place inside single quotes in a Drive search query. Backslashes
        ''' are doubled before apostrophes are escaped; in the other order, the backslash added
        ''' before each apostrophe would be doubled too. For example, O'Brien becomes O\'Brien and
        ''' a\b becomes a\\b. Nothing is returned unchanged.
        ''' </summary>
        Private Shared Function EscapeQueryValue(pValue As String) As String
            If pValue Is Nothing Then Return pValue
            Return pValue.Replace("\", "\\").Replace("'", "\'")
        End Function

        ''' <summary>
        ''' Returns a cached token if it has not expired. Otherwise it builds a signed JWT
        ''' assertion, posts it to the OAuth token endpoint with the jwt-bearer grant, stamps the
        ''' expiry time and caches the result. The lock stays held through the HTTP call, so callers
        ''' waiting on the same key get the freshly cached token rather than each fetching their
        ''' own.
        ''' </summary>
        Public Function GetAccessToken() As TokenResponse
            Dim lTokenResponse As TokenResponse = Nothing

            Using lAuthenticationLock = AuthenticationLock.CreateLock()
                If TokenCache.TryGetValue(Me.TokenCacheKey, lTokenResponse) Then
                    If lTokenResponse.HasExpired = False Then
                        Return lTokenResponse
                    Else
                        ' An expired entry is dropped here and replaced at the end of this method
                        ' once the new token arrives.
                        TokenCache.Remove(Me.TokenCacheKey)
                    End If
                End If

                Dim lRsaPrivateCrtKeyParameters As RsaPrivateCrtKeyParameters
                Using lPemReader As New PemReader(New StringReader(Me.PrivateKey))
                    ' The PEM must parse to an RSA private key with CRT parameters, which is the
                    ' form this method can convert into .NET RSA parameters.
                    lRsaPrivateCrtKeyParameters = lPemReader.ReadObject()
                End Using

                If lRsaPrivateCrtKeyParameters Is Nothing Then Throw New Exception("lRsaPrivateCrtKeyParameters is empty")

                Dim lRsaParameters = DotNetUtilities.ToRSAParameters(lRsaPrivateCrtKeyParameters)
                Dim lRsaSecurityKey As New RsaSecurityKey(lRsaParameters)

                Dim lIssuanceTime = DateTime.UtcNow
                ' The assertion asks for full Drive scope and says it is valid from now until 60
                ' minutes later. Both times are written as Unix seconds, computed from UTC.
                Dim lClaims As List(Of Claim) = {
                    New Claim("scope", "https://www.googleapis.com/auth/drive"),
                    New Claim("iat", $"{New DateTimeOffset(lIssuanceTime).ToUnixTimeSeconds()}"),
                    New Claim("exp", $"{New DateTimeOffset(lIssuanceTime.AddMinutes(60)).ToUnixTimeSeconds()}")
                }.ToList()

                ' A "sub" claim makes the token act as that user, which requires domain-wide
                ' delegation for the service account. It is left out when no delegated user was
                ' given.
                If Me.DelegatedAccountEmail IsNot Nothing Then
                    lClaims.Add(New Claim("sub", Me.DelegatedAccountEmail))
                End If

                ' The issuer is the service account email and the audience is the token endpoint.
                ' There are no separate notBefore or expires arguments because iat and exp are
                ' already passed as claims. The token is signed with RS256.
                Dim lJwtSecurityToken = New JwtSecurityToken(
                    Me.ServiceAccountEmail,
                    "https://oauth2.googleapis.com/token",
                    lClaims,
                    Nothing,
                    Nothing,
                    New SigningCredentials(lRsaSecurityKey, "RS256"))

                Dim lJwt = (New JwtSecurityTokenHandler).WriteToken(lJwtSecurityToken)

                Dim lContent As String = String.Empty

                Using lHttpRequestMessage As New HttpRequestMessage(HttpMethod.Post, New Uri("https://oauth2.googleapis.com/token"))
                    lHttpRequestMessage.Headers.Add("Accept", "application/json")
                    lHttpRequestMessage.Content = New FormUrlEncodedContent({
                        New KeyValuePair(Of String, String)("grant_type", "urn:ietf:params:oauth:grant-type:jwt-bearer"),
                        New KeyValuePair(Of String, String)("assertion", lJwt)
                    })
                    Using lHttpClient As New HttpClient
                        ' The async calls are blocked on with .Result, so this method is
                        ' synchronous and holds the lock while it waits.
                        Dim lHttpResponseMessage = lHttpClient.SendAsync(lHttpRequestMessage).Result
                        lContent = lHttpResponseMessage.Content.ReadAsStringAsync().Result
                        ' On failure the response body is included in the exception, so the token
                        ' endpoint's error text reaches the caller.
                        If Not (lHttpResponseMessage.IsSuccessStatusCode) Then Throw New Exception($"Error getting access token ('{lHttpResponseMessage.StatusCode}') - '{lContent}'")
                        lTokenResponse = JsonSerializer.Deserialize(Of TokenResponse)(lContent)
                    End Using
                End Using

                If String.IsNullOrEmpty(lTokenResponse.AccessToken) Then Throw New Exception("No access_token returned.")

                ' Expiry is measured from when the response arrives, in local time to match
                ' HasExpired. For example, expires_in = 3599 makes the token count as expired just
                ' under an hour after receipt.
                lTokenResponse.ExpiresAt = DateTime.Now.AddSeconds(lTokenResponse.ExpiresIn)

                Me.TokenCache(Me.TokenCacheKey) = lTokenResponse
            End Using

            Return lTokenResponse
        End Function

        ''' <summary>
        ''' Returns the first file that is not in the trash, sits directly in the given parent and
        ''' has exactly the given name; returns Nothing if there is none. Drive allows duplicate
        ''' names, so with several matches the choice among them is whatever comes first in the
        ''' response. The parent ID is inserted into the query without escaping; only the name is
        ''' escaped.
        ''' </summary>
        Public Function GetExistingFile(pDriveId As String, pParentFolderOrDriveId As String, pFileName As String) As GoogleFile
            Dim lQuery As String = String.Empty
            Dim lParameters As Dictionary(Of String, String) = Nothing

            lQuery = $"trashed=false and '{pParentFolderOrDriveId}' in parents and name='{EscapeQueryValue(pFileName)}'"

            lParameters = New Dictionary(Of String, String) From {
                {"fields", "incompleteSearch,nextPageToken,files(id,fullFileExtension,fileExtension,name,parents,kind,mimeType,lastModifyingUser(emailAddress),owners(emailAddress),permissions(emailAddress),createdTime,modifiedTime,ownedByMe,spaces,shared,version,trashed,description)"},
                {"q", lQuery},
                {"includeItemsFromAllDrives", "true"},
                {"supportsTeamDrives", "true"}
            }

            ' With a shared drive ID, the search is limited to that drive via corpora=drive.
            ' Without one, the default corpora applies.
            If String.IsNullOrEmpty(pDriveId) = False Then
                lParameters.Add("driveId", pDriveId)
                lParameters.Add("corpora", "drive")
            End If

            Dim lGoogleFiles = Me.MakeRequestAndParse(Of GoogleFiles)("/drive/v3/files", HttpMethod.Get, lParameters)

            ' A partial search could miss an existing file and lead a caller to create a
            ' duplicate, so it is treated as an error rather than a miss.
            If lGoogleFiles.incompleteSearch = True Then Throw New Exception("Search for file resulted in incompleteSearch=true")

            Return lGoogleFiles.Files.FirstOrDefault
        End Function

        ''' <summary>
        ''' Walks a slash-separated path one segment at a time starting from the drive root, finding
        ''' or creating each folder, and returns the ID of the last one. For example,
        ''' "Reports/Monthly" first finds or creates "Reports" under the drive ID, then finds or
        ''' creates "Monthly" under that folder, and returns the ID of "Monthly".
        ''' </summary>
        Public Function EnsureFolderExists(pDriveId As String, pPath As String) As String
            Dim lLastParentFolderOrDriveId As String = pDriveId
            Dim lFolderQuery As String = String.Empty
            Dim lParameters As Dictionary(Of String, String) = Nothing
            Dim lLastFolder As GoogleFile = Nothing

            Using lFolderLock = FolderLock.CreateLock()
                ' In VB, comparing Nothing with = String.Empty is True, so both an empty and a
                ' null path return the drive ID itself.
                If pPath = String.Empty Then
                    lLastParentFolderOrDriveId = pDriveId
                Else
                    For Each lFolder In pPath.Split("/"c)
                        lFolderQuery = $"trashed=false and '{lLastParentFolderOrDriveId}' in parents and mimeType='application/vnd.google-apps.folder' and name='{EscapeQueryValue(lFolder)}'"

                        lParameters = New Dictionary(Of String, String) From {
                            {"fields", "files(id,name,parents,kind,mimeType,trashed)"},
                            {"q", lFolderQuery},
                            {"driveId", pDriveId},
                            {"corpora", "drive"},
                            {"supportsTeamDrives", "true"},
                            {"includeItemsFromAllDrives", "true"}
                        }

                        Dim lGoogleFiles = Me.MakeRequestAndParse(Of GoogleFiles)("/drive/v3/files", HttpMethod.Get, lParameters)

                        If lGoogleFiles.incompleteSearch = True Then Throw New Exception("Search for folder resulted in incompleteSearch=true")

                        lLastFolder = lGoogleFiles.Files.FirstOrDefault

                        If lLastFolder Is Nothing Then
                            ' The missing folder is created under the current parent, and its new
                            ' ID becomes the parent for the next segment.
                            lLastFolder = Me.CreateFolder(lLastParentFolderOrDriveId, lFolder)
                        End If

                        lLastParentFolderOrDriveId = lLastFolder.Id
                    Next
                End If

                Return lLastParentFolderOrDriveId
            End Using
        End Function

        ''' <summary>
        ''' The server-side name filter is checked again with an exact, case-sensitive comparison
        ''' before a drive is returned. If no drive matches, an exception is thrown rather than
        ''' returning Nothing.
        ''' </summary>
        Public Function GetGoogleDrive(pDriveName As String) As GoogleDrive
            Dim lParameters As New Dictionary(Of String, String) From {
                {"q", $"name='{EscapeQueryValue(pDriveName)}'"}
            }
            Dim lGoogleDrives = MakeRequestAndParse(Of GoogleDrives)($"/drive/v3/drives", HttpMethod.Get, lParameters)
            Dim lGoogleDrive = lGoogleDrives.Drives.FirstOrDefault(Function(item) item.Name = pDriveName)
            If lGoogleDrive Is Nothing Then Throw New Exception($"Cannot find drive with name '{pDriveName}")
            Return lGoogleDrive
        End Function

        ''' <summary>
        ''' Creates a folder by posting metadata only: the name, a single parent and the folder MIME
        ''' type. supportsAllDrives lets the parent be in a shared drive. The fields list controls
        ''' which properties the response returns for the GoogleFile.
        ''' </summary>
        Public Function CreateFolder(pParentFolderOrDriveId As String, pFolderName As String) As GoogleFile
            Dim lParameters As Dictionary(Of String, String) = Nothing
            Dim lBody As String = Nothing
            Dim lWith As New Dictionary(Of String, Object)
            With lWith
                .Add("name", pFolderName)
                .Add("parents", {pParentFolderOrDriveId})
                .Add("mimeType", "application/vnd.google-apps.folder")
                lParameters = New Dictionary(Of String, String) From {
                    {"supportsAllDrives", "true"},
                    {"fields", "id,fullFileExtension,fileExtension,name,parents,kind,mimeType,lastModifyingUser(emailAddress),owners(emailAddress),permissions(emailAddress),createdTime,modifiedTime,ownedByMe,spaces,shared,version,trashed,description"}
                }
                ' Serialised as Dictionary(Of String, Object), so the parents array is written as
                ' a JSON array.
                lBody = JsonSerializer.Serialize(Of Dictionary(Of String, Object))(lWith)
                Using lStringContent As New StringContent(lBody)
                    Return Me.MakeRequestAndParse(Of GoogleFile)($"/drive/v3/files", HttpMethod.Post, lParameters, lStringContent)
                End Using
            End With
        End Function

        ''' <summary>
        ''' Resumable upload in two steps. The metadata is POSTed with uploadType=resumable, Drive
        ''' answers with a session URL in the Location header, and the stream is then PUT to that
        ''' URL; the second response describes the created file. When no description is given, a
        ''' default text with the current local time is used.
        ''' </summary>
        Public Function UploadFile(pFileName As String, pParentFolderId As String, pFileStream As Stream, Optional pFileType As TargetGoogleDriveFileType = TargetGoogleDriveFileType.UnknownOrDontConvert, Optional pFileDescription As String = Nothing) As GoogleFile
            Dim lFileDescription As String = String.Empty
            Dim lBody As String = String.Empty
            Dim lWith As Dictionary(Of String, Object) = Nothing
            Dim lLocationUrl As Uri = Nothing

            lFileDescription = pFileDescription

            If String.IsNullOrEmpty(lFileDescription) Then
                lFileDescription = "Uploaded by Mail & Deploy (" & DateTime.Now & ")"
            End If

            lWith = New Dictionary(Of String, Object)
            lWith.Add("name", pFileName)
            lWith.Add("description", lFileDescription)
            lWith.Add("parents", {pParentFolderId})

            ' For the three document types, the target MIME type asks Drive to convert the upload
            ' into its native format. For any other value no mimeType is sent and the content is
            ' stored as uploaded.
            Select Case pFileType
                Case TargetGoogleDriveFileType.Spreadsheet
                    lWith.Add("mimeType", "application/vnd.google-apps.spreadsheet")
                Case TargetGoogleDriveFileType.Document
                    lWith.Add("mimeType", "application/vnd.google-apps.document")
                Case TargetGoogleDriveFileType.Presentation
                    lWith.Add("mimeType", "application/vnd.google-apps.presentation")
            End Select

            lBody = JsonSerializer.Serialize(Of Dictionary(Of String, Object))(lWith)

            Using StringContent As New StringContent(lBody)
                Using lHttpResponseMessage As HttpResponseMessage = Me.MakeRequest("/upload/drive/v3/files", HttpMethod.Post, New Dictionary(Of String, String) From {{"uploadType", "resumable"}, {"supportsAllDrives", "true"}}, StringContent)
                    lHttpResponseMessage.EnsureSuccessStatusCode()

                    lLocationUrl = lHttpResponseMessage.Headers.Location

                    ' Without a session URL the content has nowhere to go, so a missing Location
                    ' header is an error.
                    If lLocationUrl Is Nothing OrElse String.IsNullOrEmpty(lLocationUrl.ToString) Then Throw New Exception("No location provided by API to upload file to.")

                    Using lStreamContent As New StreamContent(pFileStream)
                        ' The session URL is absolute https, so MakeRequest uses it unchanged,
                        ' adds no query string and still attaches the bearer token.
                        Return Me.MakeRequestAndParse(Of GoogleFile)(lLocationUrl.ToString, HttpMethod.Put, Nothing, lStreamContent)
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Replaces the content of an existing file with the same two-step resumable flow as
        ''' UploadFile. The first step is a PATCH on the file ID that sets only the description.
        ''' </summary>
        Public Function UpdateFile(pFileId As String, pFileStream As Stream, Optional pFileDescription As String = Nothing) As GoogleFile
            Dim lFileDescription As String = String.Empty
            Dim lBody As String = String.Empty
            Dim lLocationUrl As Uri = Nothing

            lFileDescription = pFileDescription

            If String.IsNullOrEmpty(lFileDescription) Then
                lFileDescription = "Updated by Mail & Deploy (" & DateTime.Now & ")"
            End If

            lBody = JsonSerializer.Serialize(Of Dictionary(Of String, Object))(New Dictionary(Of String, Object) From {
                    {"description", lFileDescription}})

            Using StringContent As New StringContent(lBody)
                Using lHttpResponseMessage As HttpResponseMessage = Me.MakeRequest($"/upload/drive/v3/files/{pFileId}", New HttpMethod("PATCH"), New Dictionary(Of String, String) From {{"uploadType", "resumable"}, {"supportsAllDrives", "true"}}, StringContent)
                    lHttpResponseMessage.EnsureSuccessStatusCode()

                    lLocationUrl = lHttpResponseMessage.Headers.Location

                    If lLocationUrl Is Nothing OrElse String.IsNullOrEmpty(lLocationUrl.ToString) Then Throw New Exception("No location provided by API to upload file to.")

                    Using lStreamContent As New StreamContent(pFileStream)
                        Return Me.MakeRequestAndParse(Of GoogleFile)(lLocationUrl.ToString, HttpMethod.Put, Nothing, lStreamContent)
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Sends one authenticated request. A path is appended to the API host, while an absolute
        ''' https URL (checked without regard to case) is used as given. Query parameters are joined
        ''' with "&amp;" when the URL already has a "?", and with "?" otherwise. Each call asks
        ''' GetAccessToken for the token, which usually comes from the cache. Any non-success status
        ''' throws with the response body in the message; only successful responses are returned.
        ''' </summary>
        Public Function MakeRequest(pPathOrUrl As String, pHttpMethod As HttpMethod, Optional pQueryParameters As Dictionary(Of String, String) = Nothing, Optional pRequestBody As HttpContent = Nothing) As HttpResponseMessage
            Dim lQueryString As String = String.Empty
            Dim lUrl As String = String.Empty
            Dim lResponseMessage As HttpResponseMessage = Nothing

            If pPathOrUrl.ToLower.StartsWith("https://") Then
                lUrl = pPathOrUrl
            Else
                lUrl = $"https://www.googleapis.com{pPathOrUrl}"
            End If

            lQueryString = Me.BuildQueryString(pQueryParameters)

            If String.IsNullOrWhiteSpace(lQueryString) = False Then
                If lUrl.Contains("?") = True Then
                    lUrl = lUrl & "&" & lQueryString
                Else
                    lUrl = lUrl & "?" & lQueryString
                End If
            End If

            Using lHttpRequestMessage As New HttpRequestMessage(pHttpMethod, New Uri(lUrl))
                lHttpRequestMessage.Headers.Add("Accept", "application/json")
                lHttpRequestMessage.Headers.Add("Authorization", $"Bearer {Me.GetAccessToken.AccessToken}")
                lHttpRequestMessage.Content = pRequestBody

                Using lHttpClient As New HttpClient
                    lResponseMessage = lHttpClient.SendAsync(lHttpRequestMessage).Result

                    If lResponseMessage.IsSuccessStatusCode = False Then
                        Dim lResponse As String = lResponseMessage.Content.ReadAsStringAsync().Result

                        Throw New Exception($"Request returned '{lResponseMessage.StatusCode}' - ${lResponse}")
                    End If

                    Return lResponseMessage
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Runs MakeRequest, reads the body as text and deserialises it into T with default
        ''' System.Text.Json options. The JsonPropertyName attributes on the DTOs supply the
        ''' matching property names. The response is disposed before the result is returned.
        ''' </summary>
        Public Function MakeRequestAndParse(Of T)(pPathOrUrl As String, pHttpMethod As HttpMethod, Optional pQueryParameters As Dictionary(Of String, String) = Nothing, Optional pRequestBody As HttpContent = Nothing) As T
            Dim lResponse As String = String.Empty

            Using lHttpResponseMessage = Me.MakeRequest(pPathOrUrl, pHttpMethod, pQueryParameters, pRequestBody)
                lResponse = lHttpResponseMessage.Content.ReadAsStringAsync().Result
                Return JsonSerializer.Deserialize(Of T)(lResponse)
            End Using
        End Function
    End Class

    Public Class GoogleDrives
        <JsonPropertyName("kind")>
        Public Property Kind As String

        <JsonPropertyName("drives")>
        Public Property Drives As GoogleDrive()
    End Class

    ''' <summary>
    ''' Only the properties listed in the request's fields parameter get values; any others keep
    ''' their defaults, such as Nothing, False or 0.
    ''' </summary>
    Public Class GoogleFile
        <JsonPropertyName("kind")>
        Public Property Kind As String

        <JsonPropertyName("id")>
        Public Property Id As String

        <JsonPropertyName("name")>
        Public Property Name As String

        <JsonPropertyName("description")>
        Public Property Description As String

        <JsonPropertyName("version")>
        Public Property Version As String

        <JsonPropertyName("trashed")>
        Public Property Trashed As Boolean

        <JsonPropertyName("createdTime")>
        Public Property CreatedTime As DateTime

        <JsonPropertyName("modifiedTime")>
        Public Property ModifiedTime As DateTime

        <JsonPropertyName("mimeType")>
        Public Property MimeType As String

        <JsonPropertyName("size")>
        Public Property Size As Integer

        <JsonPropertyName("parents")>
        Public Property Parents As String()

        <JsonPropertyName("spaces")>
        Public Property Spaces As String()

        <JsonPropertyName("fileExtension")>
        Public Property FileExtension As String

        <JsonPropertyName("fullFileExtension")>
        Public Property FullFileExtension As String

        ''' <summary>
        ''' Returns an empty string instead of Nothing when there are no parents, so callers can use
        ''' the result without a null check.
        ''' </summary>
        Public ReadOnly Property FirstParentId As String
            Get
                If Parents Is Nothing Then Return ""
                If Parents.Count = 0 Then Return ""
                Return Parents.First()
            End Get
        End Property

        ''' <summary>
        ''' Drive marks folders by this MIME type; it is the same value EnsureFolderExists searches
        ''' for and CreateFolder sets.
        ''' </summary>
        Public ReadOnly Property IsFolder As Boolean
            Get
                Return MimeType = "application/vnd.google-apps.folder"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' incompleteSearch stays False when the response omits it, for example when the fields list
    ''' does not ask for it.
    ''' </summary>
    Public Class GoogleFiles
        <JsonPropertyName("incompleteSearch")>
        Public Property incompleteSearch As Boolean

        <JsonPropertyName("files")>
        Public Property Files As GoogleFile()
    End Class

    ''' <summary>
    ''' The access_token, token_type and expires_in fields come from the token endpoint's JSON.
    ''' ExpiresAt is set locally after the response is deserialised.
    ''' </summary>
    Public Class TokenResponse
        <JsonPropertyName("access_token")>
        Public Property AccessToken As String

        <JsonPropertyName("token_type")>
        Public Property TokenType As String

        <JsonPropertyName("expires_in")>
        Public Property ExpiresIn As Integer

        ''' <summary>
        ''' Defaults to DateTime.MinValue, so a response whose expiry was never stamped counts as
        ''' already expired.
        ''' </summary>
        Public Property ExpiresAt As DateTime = Nothing

        Public ReadOnly Property HasExpired As Boolean
            Get
                ' Uses local time, the same clock that GetAccessToken uses to set ExpiresAt.
                Return DateTime.Now > ExpiresAt
            End Get
        End Property
    End Class

End Namespace
