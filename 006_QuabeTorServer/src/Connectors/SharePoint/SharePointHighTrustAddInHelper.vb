Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Net
Imports Microsoft.IdentityModel.Tokens
Imports System.Security.Cryptography.X509Certificates
Imports System.IdentityModel.Tokens.Jwt
Imports System.Security.Claims
Imports Microsoft.SharePoint.Client

Namespace Connectors.SharePoint
    ''' <summary>
    ''' Implements all the steps required to set up App-Only access to SharePoint via OAuth 2.0 authentication suitable for background tasks using High Trust method.
    ''' </summary>
    Public Class SharePointHighTrustAddInHelper
        Implements IDisposable

        Private _UserAgent As String = String.Empty
        Friend ReadOnly Property UserAgent As String
            Get
                Return _UserAgent
            End Get
        End Property
        Private _SiteUrl As String = String.Empty
        Friend ReadOnly Property SiteUrl As String
            Get
                Return _SiteUrl
            End Get
        End Property
        Private _ClientId As String = String.Empty
        Friend ReadOnly Property ClientId As String
            Get
                Return _ClientId
            End Get
        End Property
        Private _DomainName As String = String.Empty
        Friend ReadOnly Property DomainName As String
            Get
                Return _DomainName
            End Get
        End Property
        ''' <summary>
        ''' Built once from Certificate in the constructor and reused to sign every token.
        ''' </summary>
        Private _SigningCredentials As X509SigningCredentials = Nothing
        Friend ReadOnly Property SigningCredentials As X509SigningCredentials
            Get
                Return _SigningCredentials
            End Get
        End Property
        Private _Certificate As X509Certificate2 = Nothing
        Friend ReadOnly Property Certificate As X509Certificate2
            Get
                Return _Certificate
            End Get
        End Property
        ''' <summary>
        ''' Invoked without a Nothing check in token creation, folder lookup, upload and realm
        ''' retrieval, so callers must supply a logger.
        ''' </summary>
        Private _DebugLogger As Action(Of String)
        Friend ReadOnly Property DebugLogger As Action(Of String)
            Get
                Return _DebugLogger
            End Get
        End Property
        ''' <summary>
        ''' An empty value means the realm has not been fetched yet; GetRealm fills it on first use,
        ''' and a caller may set it beforehand to skip that HTTP request.
        ''' </summary>
        Friend Property CachedRealm As String = String.Empty

        Public Sub New(pSiteUrl As String, pClientId As String, pCertificate As Byte(), pCertificatePassword As String, pUserAgent As String, ByVal pLogger As Action(Of String))
            ' The site URL, client id and certificate bytes are required; the user agent and
            ' password are not checked.
            If String.IsNullOrWhiteSpace(pSiteUrl) Then Throw New ArgumentOutOfRangeException(String.Format("{0} is empty or null", NameOf(pSiteUrl)))
            If String.IsNullOrWhiteSpace(pClientId) Then Throw New ArgumentOutOfRangeException(String.Format("{0} is empty or null", NameOf(pClientId)))
            If pCertificate Is Nothing Then Throw New ArgumentOutOfRangeException(String.Format("{0} null", NameOf(pCertificate)))

            _UserAgent = pUserAgent
            _SiteUrl = pSiteUrl
            _ClientId = pClientId
            ' Authority is the host plus any non-default port, and it becomes part of the token
            ' audience in GenerateJwtToken.
            _DomainName = New Uri(SiteUrl).Authority
            ' Loading the certificate from bytes with the password fails here if the data or
            ' password is wrong, before any network call.
            _Certificate = New X509Certificate2(pCertificate, pCertificatePassword)
            _SigningCredentials = New X509SigningCredentials(Certificate)
            _DebugLogger = pLogger
        End Sub

        ''' <summary>
        ''' Each call signs a new token, which expires after 15 minutes; the handler puts that same
        ''' token and the user agent on every request the returned context executes, so the caller
        ''' owns and disposes the context.
        ''' </summary>
        Friend Function GetContext() As ClientContext
            Dim token As SecurityToken = GenerateJwtToken()
            Dim tokenHandler As New JwtSecurityTokenHandler
            Dim stringToken As String = tokenHandler.WriteToken(token)

            Dim clientContext As New ClientContext(SiteUrl)
            AddHandler clientContext.ExecutingWebRequest, Sub(sender, e)
                                                              e.WebRequestExecutor.WebRequest.UserAgent = UserAgent
                                                              e.WebRequestExecutor.RequestHeaders("Authorization") = $"Bearer {stringToken}"
                                                          End Sub

            Return clientContext
        End Function

        Private Function GenerateJwtToken() As SecurityToken
            ' The realm lookup happens before any token field is set, so a failing realm request
            ' stops token creation.
            Dim realm As String = GetRealm()
            ' For client id c and realm r the issuer is "c@r", and the same string is the token's
            ' name-identifier claim.
            Dim issuer As String = $"{ClientId}@{realm}"

            Dim descriptor As New SecurityTokenDescriptor
            descriptor.Issuer = issuer
            descriptor.Expires = DateTime.UtcNow.AddMinutes(15)
            descriptor.SigningCredentials = SigningCredentials
            ' The audience joins a fixed identifier, the site authority and the realm, for example
            ' ".../host@r".
            descriptor.Audience = $"00000003-0000-0ff1-ce00-000000000000/{DomainName}@{realm}"
            descriptor.Subject = New ClaimsIdentity(New Claim() {New Claim(ClaimTypes.NameIdentifier, issuer)})

            Dim token As JwtSecurityToken = CType(New JwtSecurityTokenHandler().CreateToken(descriptor), JwtSecurityToken)
            Dim claims = From c In token.Claims Select String.Format("{0}={1}", c.Type, c.Value)
            DebugLogger.Invoke($"Created JWT with the following claims: {String.Join(", ", claims)}")

            Return token
        End Function

        ''' <summary>
        ''' A value starting with "/" is read as a server-relative folder URL; anything else is
        ''' looked up as a list title and its root folder is used. The Load and ExecuteQuery round
        ''' trip makes a missing library fail here, and any exception is rethrown as a plain
        ''' Exception that carries the argument and the original error text.
        ''' </summary>
        Friend Function GetDocumentLibrary(pContext As ClientContext, pDocumentLibraryOrServerRelativeUrl As String) As Folder
            Dim result As Folder = Nothing
            Dim rootFolder As Folder = Nothing

            Try
                If (pDocumentLibraryOrServerRelativeUrl.StartsWith("/") = True) Then
                    DebugLogger.Invoke("Looking up root folder using server relative URL.")
                    rootFolder = pContext.Web.GetFolderByServerRelativeUrl(pDocumentLibraryOrServerRelativeUrl)
                Else
                    DebugLogger.Invoke("Looking up root folder using document folder name.")
                    rootFolder = pContext.Web.Lists.GetByTitle(pDocumentLibraryOrServerRelativeUrl).RootFolder
                End If
                pContext.Load(rootFolder)
                pContext.ExecuteQuery()
                DebugLogger.Invoke($"Established root folder of document library '{pDocumentLibraryOrServerRelativeUrl}'")

                result = rootFolder
            Catch ex As Exception
                'throw special error in case of invalid document library
                Throw New Exception($"Error locating document library from '{pDocumentLibraryOrServerRelativeUrl} - error was: {ex.ToString}")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Uploads one or more files to a specific document library and optionally to a folder within it.
        ''' </summary>
        ''' <param name="pFiles">Files to be uploaded.</param>
        ''' <param name="pDocumentLibraryOrServerRelativeUrl">Name of document library where files shall be saved or server-relative URL of folder (beginning with "/") to be targeted.</param>
        ''' <param name="pRemoteDirectoryPath">Optional remote directory of document library where files shall be uploaded to. Path is relative to document library root.</param>
        Public Sub UploadFiles(pFiles As IEnumerable(Of FileWrapper), pDocumentLibraryOrServerRelativeUrl As String, pRemoteDirectoryPath As String)
            ' Only the library argument is checked; pFiles is enumerated without a Nothing check.
            If (String.IsNullOrWhiteSpace(pDocumentLibraryOrServerRelativeUrl) = True) Then
                Throw New ArgumentException("Please provide the name of a valid document library.", "pDocumentLibraryOrServerRelativeUrl")
            End If

            Dim targetFolder As Folder

            Using clientContext As ClientContext = GetContext()
                targetFolder = GetDocumentLibrary(clientContext, pDocumentLibraryOrServerRelativeUrl)
                DebugLogger.Invoke($"Established root folder of document library '{pDocumentLibraryOrServerRelativeUrl}' = '{targetFolder.ServerRelativeUrl}'")

                ' An empty or Nothing path uploads straight into the library root; otherwise the
                ' target is the folder that EnsureFolder creates or finds, and it is reloaded so
                ' the name and URL logged next are filled in.
                If (String.IsNullOrEmpty(pRemoteDirectoryPath) = False) Then
                    'Ensure folder
                    targetFolder = EnsureFolder(clientContext, targetFolder, pRemoteDirectoryPath)
                    clientContext.Load(targetFolder)
                    clientContext.ExecuteQuery()
                End If

                DebugLogger.Invoke($"Established parent folder '{targetFolder.Name}' ({targetFolder.ServerRelativeUrl})")
                For Each currentFile In pFiles
                    Dim uploadFile As FileCreationInformation = New FileCreationInformation
                    uploadFile.ContentStream = currentFile.Stream
                    ' Only the file-name part of TargetName is used, so "out/report.xlsx" is
                    ' stored as report.xlsx directly in the target folder, and two wrappers with
                    ' the same file name overwrite each other.
                    uploadFile.Url = Path.GetFileName(currentFile.TargetName)
                    uploadFile.Overwrite = True

                    DebugLogger.Invoke($"Added file with targetName '{currentFile.TargetName}'")
                    ' Adding only queues the upload; the streams must stay open until the
                    ' ExecuteQuery below, and this method does not dispose them.
                    targetFolder.Files.Add(uploadFile)
                Next

                DebugLogger.Invoke("Running upload")
                clientContext.ExecuteQuery()
                DebugLogger.Invoke("Upload finished")
            End Using
        End Sub

        ''' <summary>
        ''' Walks folderPath one segment at a time below parentFolder, reusing a child whose Name
        ''' equals the segment or creating it, and returns the deepest folder. Splitting drops empty
        ''' entries, so "a//b/" yields a then b, and a path made only of slashes returns
        ''' parentFolder unchanged. Each level costs one query to list children, plus one more when
        ''' a folder is created.
        ''' </summary>
        Private Function EnsureFolder(context As ClientContext, parentFolder As Folder, folderPath As String) As Folder
            Dim tokens = folderPath.Split("/".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            Dim resultFolder = parentFolder

            For Each name In tokens
                Dim found = False

                context.Load(resultFolder.Folders)
                context.Load(resultFolder)
                context.ExecuteQuery()

                For Each current As Folder In resultFolder.Folders
                    If (current.Name = name) Then
                        resultFolder = current
                        found = True
                        Exit For

                    End If
                Next

                If (found = False) Then
                    'Create folder
                    DebugLogger.Invoke($"Creating folder '{name}' inside '{resultFolder.Name}'")
                    ' The created folder becomes the parent for the next segment, so missing
                    ' intermediate folders are created in order.
                    resultFolder = resultFolder.Folders.Add(name)
                    context.ExecuteQuery()
                End If
            Next

            Return resultFolder
        End Function

        ''' <summary>
        '''  By calling _vti_bin/client.svc in app web and retrieving Realm from response header
        '''  Note: This is a true REST scenario where the app does not have programmatic way of retrieving the Realm and has to do a trick like this
        ''' </summary>
        ''' <returns></returns>
        Friend Function GetRealm() As String
            ' The request is sent only while CachedRealm is empty; after success every later call
            ' returns the cached value.
            If (CachedRealm = String.Empty) Then
                Using httpClient As New System.Net.Http.HttpClient()
                    httpClient.DefaultRequestHeaders.UserAgent.ParseAdd($"quabetor-addin/1.0")
                    ' The empty bearer token makes the endpoint reply with an authenticate
                    ' challenge whose header carries the realm.
                    httpClient.DefaultRequestHeaders.Authorization = New Net.Http.Headers.AuthenticationHeaderValue("Bearer", "")

                    Dim sharepointUrl As String = String.Empty
                    ' Adds a separator only when missing, so a site URL ending in "/sites/a" or
                    ' "/sites/a/" both lead to "/sites/a/_vti_bin/client.svc".
                    If (SiteUrl.EndsWith("/") = False) Then sharepointUrl = "/"

                    Dim response = httpClient.GetAsync($"{SiteUrl}{sharepointUrl}_vti_bin/client.svc").Await()
                    Dim Realm As String = String.Empty
                    Dim content = response.Content.ReadAsStringAsync().Await()
                    ' Header names are matched without regard to case, and exactly one
                    ' www-authenticate header is required; zero or several throw.
                    Dim values = response.Headers.Where(Function(x) String.Compare(x.Key, "www-authenticate", True) = 0)

                    If (values.Count <> 1) Then Throw New Exception($"Expecting single www-authenticate header but found {values.Count}.")

                    ' Each header value is split on commas; for Bearer realm="abc",client_id="x"
                    ' the first part becomes abc once the prefix and quotes are removed, and
                    ' scanning stops at the first realm found.
                    For Each value In values.Single.Value
                        Dim subValues = value.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

                        For Each subValue In subValues
                            If (subValue.StartsWith("Bearer realm=")) Then
                                Realm = subValue.Replace("Bearer realm=", "")
                                Realm = Realm.Replace("""", "")
                                Exit For
                            End If
                        Next

                        If (Realm <> String.Empty) Then Exit For
                    Next

                    ' Nothing is cached when no realm is found, so the next call tries the request
                    ' again.
                    If (Realm = String.Empty) Then Throw New Exception("Realm not found in response headers.")
                    CachedRealm = Realm
                    DebugLogger.Invoke($"Realm retrieved: {CachedRealm}")
                End Using
            End If

            Return CachedRealm
        End Function

        ''' <summary>
        ''' Pairs a content stream with the target name used by UploadFiles; only the file-name part
        ''' of the target name is kept.
        ''' </summary>
        Public Class FileWrapper
            Private _TargetName As String
            Public ReadOnly Property TargetName As String
                Get
                    Return _TargetName
                End Get
            End Property
            Private _Stream As Stream
            Public ReadOnly Property Stream As Stream
                Get
                    Return _Stream
                End Get
            End Property

            Public Sub New(stream As Stream, targetName As String)
                _Stream = stream
                _TargetName = targetName
            End Sub
        End Class

        ''' <summary>
        ''' Only the certificate is released; contexts returned by GetContext are disposed by their
        ''' callers.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Certificate.Dispose()
        End Sub
    End Class
End Namespace
