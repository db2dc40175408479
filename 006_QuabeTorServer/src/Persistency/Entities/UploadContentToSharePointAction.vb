' Uploads the files of a task's content reference to a SharePoint site, using one of four
' connection modes chosen by InstanceType. CollectValidationMessages checks that the settings each
' mode needs are filled in. ExecuteAction turns the content structure and the RemotePath
' expression into file names and a target directory, then hands them to one of three upload
' routines: MsGraphConnector for both online modes, a CSOM ClientContext for OnPremise, and
' SharePointHighTrustAddInHelper for OnPremiseHighTrust. Each routine stores its list of upload
' paths in the current TaskExecutionContext, and CreateFinishedExecutionLogEntry reads that list
' back. The finished entry therefore only carries paths when an upload routine ran earlier in the
' same execution.
Imports QuabeTor.Server.Persistency.Validation

Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Model.EntityPropertyFeature
Imports QuabeTor.Server.Connectors.MsGraph
Imports QuabeTor.Server.Connectors.SharePoint
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Runtime
Imports System.Text
Imports System.Security
Imports System.IO
Imports QuabeTor.Server.Codes
Imports QuabeTor.Server.Data
Imports Microsoft.SharePoint.Client
Imports System.Security.Cryptography.X509Certificates

Namespace Persistency.Entities
''' <summary>
''' Action entity that is stored and validated through its EntityProperty members and runs inside a
''' task execution.
''' </summary>
<Action(ActionHierarchyType.FullActionHierarchy)>
Friend Class UploadContentToSharePointAction
    Inherits Action

#Region "Private enums"

    ''' <summary>
    ''' Online and OnlineDelegated share one upload routine and differ only in how the connector is
    ''' created. The two on-premise values each have their own routine.
    ''' </summary>
    Friend Enum SharePointInstanceType As Byte
        Online = 0
        OnPremise = 1
        OnlineDelegated = 2
        OnPremiseHighTrust = 3
    End Enum

    ''' <summary>
    ''' Only read for the two online instance types. Dropdown uses the stored SiteId as is, while
    ''' Expression evaluates SiteIdExpression at execution time.
    ''' </summary>
    Friend Enum SharePointSiteSelectionMethod As Byte
        Dropdown = 0
        Expression = 1
    End Enum

#End Region

#Region "Private static fields"

    ''' <summary>
    ''' Shared by all instances, and passed to the high-trust helper as its debug logging callback.
    ''' </summary>
    Private Shared ReadOnly _LogWriter As RawLogWriter = New RawLogWriter("UploadContentToSharePointAction")

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Secrets start as encrypted empty strings rather than Nothing, so validation and upload can
    ''' read PlainText without null checks. Expressions and Certificate start as Nothing, which
    ''' validation reports as empty where the mode requires them.
    ''' </summary>
    Public Sub New()
        Me.InstanceType = SharePointInstanceType.Online
        Me.SiteSelectionMethod = SharePointSiteSelectionMethod.Dropdown
        Me.Url = String.Empty
        Me.Username = String.Empty
        Me.Password = EncryptedString.FromPlainText(String.Empty)
        Me.TenantId = String.Empty
        Me.ClientId = String.Empty
        Me.ClientSecret = EncryptedString.FromPlainText(String.Empty)
        Me.SiteId = String.Empty
        Me.SiteIdExpression = Nothing
        Me.ContentReference = New ContentReference()
        Me.DocumentLibrary = Nothing
        Me.RemotePath = Nothing
        Me.RefreshToken = EncryptedString.FromPlainText(String.Empty)
        Me.AccountId = String.Empty
        Me.Certificate = Nothing
        Me.CertificatePassword = EncryptedString.FromPlainText(String.Empty)
    End Sub

#End Region

#Region "Private static properties"

    Private Shared ReadOnly Property LogWriter As RawLogWriter
        Get
            Return _LogWriter
        End Get
    End Property

#End Region

#Region "Internal properties"

    <EntityProperty>
    Friend Property InstanceType As SharePointInstanceType

    <EntityProperty>
    Friend Property SiteSelectionMethod As SharePointSiteSelectionMethod

    <EntityProperty>
    Friend Property Url As String

    <EntityProperty>
    Friend Property Username As String

    <EntityProperty(InternalSecret)>
    Friend Property Password As EncryptedString

    ''' <summary>
    ''' TenantId and ClientId are required for both online modes, and ClientId is also required for
    ''' OnPremiseHighTrust.
    ''' </summary>
    <EntityProperty> Friend Property TenantId As String
    <EntityProperty> Friend Property ClientId As String
    <EntityProperty(InternalSecret)> Friend Property ClientSecret As EncryptedString
    <EntityProperty>
    Friend Property SiteId As String

    <EntityProperty>
    Friend Property SiteIdExpression As Expression

    <EntityProperty>
    Friend Property ContentReference As ContentReference

    ''' <summary>
    ''' Optional for the online modes, where Nothing is passed through to the connector. Required
    ''' for OnPremiseHighTrust.
    ''' </summary>
    <EntityProperty>
    Friend Property DocumentLibrary As Expression

    ''' <summary>
    ''' For a single unnamed file this is the target file path without extension. For multiple named
    ''' files it is the target directory.
    ''' </summary>
    <EntityProperty>
    Friend Property RemotePath As Expression

    ''' <summary>
    ''' Used only by OnlineDelegated. It is overwritten in the repository whenever the Graph
    ''' connector reports a new token.
    ''' </summary>
    <EntityProperty(InternalSecret)>
    Friend Property RefreshToken As EncryptedString

    <EntityProperty>
    Friend Property AccountId As String

    ''' <summary>
    ''' Raw certificate bytes for the high-trust mode. Validation only accepts bytes that
    ''' X509Certificate2 recognises as some content type.
    ''' </summary>
    <EntityProperty(InternalSecret)>
    Friend Property Certificate As Byte()

    <EntityProperty(InternalSecret)>
    Friend Property CertificatePassword As EncryptedString

#End Region

#Region "Private properties"

    ''' <summary>
    ''' Kept in TaskExecutionContext.Current instead of a field, so the upload paths belong to the
    ''' current execution. The upload routines write it and CreateFinishedExecutionLogEntry reads
    ''' it.
    ''' </summary>
    Private Property CachedExecutionLogEntryAdditionalInformation As String
        Get
            Return CStr(TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation"))
        End Get
        Set(value As String)
            TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = value
        End Set
    End Property

#End Region

#Region "Protected methods"

    ''' <summary>
    ''' Base messages are collected first. Site selection is then checked for the online modes, then
    ''' credentials per instance type, and finally RemotePath for every mode. An unknown
    ''' SiteSelectionMethod throws instead of adding a message.
    ''' </summary>
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
        Dim lValidationMessages As List(Of String)

        lValidationMessages = New List(Of String)
        MyBase.CollectValidationMessages(pResult)

        Select Case Me.InstanceType
            Case SharePointInstanceType.Online, SharePointInstanceType.OnlineDelegated
                Select Case Me.SiteSelectionMethod
                    Case SharePointSiteSelectionMethod.Dropdown
                        If Me.SiteId = String.Empty Then
                            pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("SiteId"))
                        End If
                    Case SharePointSiteSelectionMethod.Expression
                        If Me.SiteIdExpression Is Nothing Then
                            pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("SiteIdExpression"))
                        End If
                    ' Only reached when a byte value outside the enum was stored.
                    Case Else
                        Throw New Exception($"Unsupported {NameOf(Me.SiteSelectionMethod)} '{Me.SiteSelectionMethod}'")
                End Select
        End Select

        ' On-premise instance types fall through the first Select without any site check. An
        ' unknown InstanceType matches no case here and gets only the RemotePath check.
        Select Case Me.InstanceType
            Case SharePointInstanceType.Online
                If Me.TenantId = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.TenantId)))
                If Me.ClientId = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.ClientId)))
            Case SharePointInstanceType.OnlineDelegated
                If Me.TenantId = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.TenantId)))
                If Me.ClientId = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.ClientId)))
                If Me.ClientSecret.PlainText = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.ClientSecret)))
                If Me.RefreshToken.PlainText = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.RefreshToken)))
                If Me.AccountId = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.AccountId)))
            ' Password is not checked, so an empty password passes validation for OnPremise.
            Case SharePointInstanceType.OnPremise
                If Me.Url = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.Url)))
                If Me.Username = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.Username)))
            Case SharePointInstanceType.OnPremiseHighTrust
                If Me.Url = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.Url)))
                If Me.ClientId = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.ClientId)))
                ' Missing bytes count as empty. Bytes that are present but unrecognised count as a
                ' format error, and so does GetCertContentType throwing, for example on an empty
                ' array.
                If Me.Certificate Is Nothing Then
                    pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.Certificate)))
                Else
                    Try
                        If X509Certificate2.GetCertContentType(Me.Certificate) = X509ContentType.Unknown Then
                            pResult.AddValidationMessage(CreatePropertyMustHaveCorrectFormatValidationMessage(NameOf(Me.Certificate)))
                        End If
                    Catch ex As Exception
                        pResult.AddValidationMessage(CreatePropertyMustHaveCorrectFormatValidationMessage(NameOf(Me.Certificate)))
                    End Try
                End If
                ' DocumentLibrary is mandatory only in this mode, because the high-trust helper
                ' always receives it as its library or server-relative URL.
                If Me.DocumentLibrary Is Nothing Then
                    pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.DocumentLibrary)))
                End If
        End Select

        If Me.RemotePath Is Nothing Then
            pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.RemotePath)))
        End If
    End Sub

    ''' <summary>
    ''' Picks a localized caption phrase per instance type. Only the on-premise phrases receive Url
    ''' as a format argument, since the online modes keep Url empty.
    ''' </summary>
    Friend Overrides Function GetFormattedActionCaption() As LocalizableString
        Dim lCaption As LocalizableString

        Select Case Me.InstanceType
            Case SharePointInstanceType.Online
                lCaption = New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action.Online"))
            Case SharePointInstanceType.OnlineDelegated
                lCaption = New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action.OnlineDelegated"))
            Case SharePointInstanceType.OnPremise
                lCaption = New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action.OnPremise"), Me.Url)
            Case SharePointInstanceType.OnPremiseHighTrust
                lCaption = New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action.OnPremiseHighTrust"), Me.Url)
            Case Else
                Throw New Exception("The SharePoint instance type '" & Me.InstanceType.ToString() & "' is not supported.")
        End Select

        Return lCaption
    End Function

    ''' <summary>
    ''' Runs in two stages: first it resolves the file list and remote directory, then it evaluates
    ''' the mode-specific expressions and dispatches to one upload routine.
    ''' </summary>
    Friend Overrides Function ExecuteAction() As Boolean
        Dim lDocumentLibrary As String
        Dim lRemotePath As String
        Dim lRemoteDirectoryPath As String
        Dim lFileNameWithRelativeRemotePath As String
        Dim lSingleFile As MemoryFile
        Dim lFiles As List(Of MemoryFile)
        Dim lSiteId As String

        lFileNameWithRelativeRemotePath = String.Empty
        lRemoteDirectoryPath = String.Empty
        lSingleFile = Nothing
        lFiles = New List(Of MemoryFile)
        lDocumentLibrary = Nothing
        lSiteId = Me.SiteId

        ' Any other content structure matches no case and leaves lFiles empty. The chosen routine
        ' still connects, and OnPremise still creates the directory folders, but no file is
        ' uploaded.
        Select Case Me.ContentReference.GetContentStructure()
            Case ContentReference.ContentReferenceContentStructure.SingleFileWithoutName
                lSingleFile = Me.ContentReference.GetFiles().First()

                ' The file extension is appended to the evaluated path, and the path is split at
                ' the last slash. With RemotePath "Reports/Q1/summary" and extension ".pdf", the
                ' directory becomes "Reports/Q1" and the file name "summary.pdf". Without a slash,
                ' the directory stays empty.
                lFileNameWithRelativeRemotePath = Me.RemotePath.EvaluateScalar(Of String)() & lSingleFile.Extension
                If lFileNameWithRelativeRemotePath.Contains("/") Then
                    lRemoteDirectoryPath = lFileNameWithRelativeRemotePath.Substring(0, lFileNameWithRelativeRemotePath.LastIndexOf("/"))
                    lSingleFile.Name = lFileNameWithRelativeRemotePath.Substring(lFileNameWithRelativeRemotePath.LastIndexOf("/") + 1)
                Else
                    lSingleFile.Name = lFileNameWithRelativeRemotePath
                End If

                lFiles.Add(lSingleFile)
            Case ContentReference.ContentReferenceContentStructure.MultipleFilesWithName
                lFiles.AddRange(Me.ContentReference.GetFiles())
                ' One trailing slash is removed because every upload routine appends "/" plus the
                ' file name; "Archive/" becomes "Archive". A leading slash is kept here and
                ' stripped later by the on-premise routines.
                lRemoteDirectoryPath = Me.RemotePath.EvaluateScalar(Of String)()
                If lRemoteDirectoryPath.EndsWith("/") Then
                    lRemoteDirectoryPath = lRemoteDirectoryPath.Substring(0, lRemoteDirectoryPath.Length - 1)
                End If
        End Select

        Select Case Me.InstanceType
            Case SharePointInstanceType.Online, SharePointInstanceType.OnlineDelegated
                If Me.DocumentLibrary IsNot Nothing Then
                    lDocumentLibrary = Me.DocumentLibrary.EvaluateScalar(Of String)
                End If

                ' SiteIdExpression is evaluated only in Expression mode. Otherwise the SiteId
                ' captured at the top of the method is used.
                If Me.SiteSelectionMethod = SharePointSiteSelectionMethod.Expression Then
                    lSiteId = Me.SiteIdExpression.EvaluateScalar(Of String)
                End If

                Me.UploadToOnlineSharePoint(lSiteId, lFiles, lDocumentLibrary, lRemoteDirectoryPath)
            Case SharePointInstanceType.OnPremise
                Me.UploadToOnPremiseSharePoint(lFiles, lRemoteDirectoryPath)
            Case SharePointInstanceType.OnPremiseHighTrust
                If Me.DocumentLibrary IsNot Nothing Then
                    lDocumentLibrary = Me.DocumentLibrary.EvaluateScalar(Of String)
                End If

                Me.UploadToOnPremiseSharePointHighTrustAddIn(lFiles, lDocumentLibrary, lRemoteDirectoryPath)
        End Select

        ' Always reports success. Any failure surfaces as an exception from evaluation or from the
        ' upload routines.
        Return True
    End Function

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Creates a Graph connector from client credentials (Online) or from a refresh token
    ''' (OnlineDelegated). It then uploads each file to directory &amp; "/" &amp; name and logs each
    ''' path, prefixed with "library:" when a library is given.
    ''' </summary>
    Private Sub UploadToOnlineSharePoint(pSiteId As String, pFiles As IEnumerable(Of MemoryFile), pDocumentLibrary As String, pRemoteDirectoryPath As String)
        Dim lLogBuilder As StringBuilder
        Dim lMsGraphConnector As MsGraphConnector

        lLogBuilder = New StringBuilder
        lMsGraphConnector = Nothing
        Select Case Me.InstanceType
            Case SharePointInstanceType.Online
                lMsGraphConnector = MsGraphConnector.Create(Me.TenantId, Me.ClientId, Me.ClientSecret.PlainText)
            Case SharePointInstanceType.OnlineDelegated
                ' The callback receives a rotated refresh token and writes it back into the stored
                ' task under an exclusive write context, so the next run starts with the new
                ' token.
                lMsGraphConnector = MsGraphConnector.CreateFromRefreshToken(Me.TenantId, Me.ClientId, Me.ClientSecret.PlainText, Me.RefreshToken.PlainText,
                                                                            Sub(pNewRefreshToken As String)
                                                                                Dim lTask As Task

                                                                                Using RuntimeContext.Repository.CreateExclusiveWriteContext()
                                                                                    lTask = RuntimeContext.Repository.QueryEntity(Of Task)(TaskExecutionContext.Current.Task.Id)
                                                                                    ' If the task no longer exists in the repository,
                                                                                    ' the new token is dropped and nothing is persisted.
                                                                                    If lTask Is Nothing Then
                                                                                        Exit Sub
                                                                                    End If

                                                                                    For Each lComponent In lTask.GetComponents()
                                                                                        ' The action is found among the task's components by
                                                                                        ' Id, because the repository returns a separate
                                                                                        ' entity graph from the one currently executing.
                                                                                        If TypeOf lComponent Is UploadContentToSharePointAction AndAlso lComponent.Id = Me.Id Then
                                                                                            DirectCast(lComponent, UploadContentToSharePointAction).RefreshToken = EncryptedString.FromPlainText(pNewRefreshToken)
                                                                                            Exit For
                                                                                        End If
                                                                                    Next

                                                                                    ' The task is persisted even when no matching
                                                                                    ' component was found.
                                                                                    RuntimeContext.Repository.PersistEntity(lTask)
                                                                                End Using
                                                                            End Sub)
            Case Else
                Throw New Exception($"Unsupported sharepoint instance type '{Me.InstanceType}")
        End Select

        lLogBuilder.AppendLine("UPLOAD PATHS:")

        With lMsGraphConnector
            For Each lFile In pFiles
                ' An empty directory, which comes from a RemotePath without a slash, yields a path
                ' with a leading slash such as "/summary.pdf".
                .UploadToSite(pSiteId, pDocumentLibrary, pRemoteDirectoryPath & "/" & lFile.Name, lFile.Content)
                If pDocumentLibrary Is Nothing Then
                    lLogBuilder.AppendLine(pRemoteDirectoryPath & "/" & lFile.Name)
                Else
                    lLogBuilder.AppendLine(pDocumentLibrary & ":" & pRemoteDirectoryPath & "/" & lFile.Name)
                End If
            Next
        End With
        Me.CachedExecutionLogEntryAdditionalInformation = lLogBuilder.ToString()
    End Sub

    ''' <summary>
    ''' Uploads through the high-trust add-in helper, one file per UploadFiles call. Only one
    ''' leading slash is stripped from the directory, so "/Docs" is sent as "Docs".
    ''' </summary>
    Private Sub UploadToOnPremiseSharePointHighTrustAddIn(pFiles As IEnumerable(Of MemoryFile), pDocumentLibraryOrServerRelativeUrl As String, pRemoteDirectoryPath As String)
        Dim lLogBuilder As StringBuilder
        Dim lRemoteDirectoryPath As String

        lLogBuilder = New StringBuilder()
        lRemoteDirectoryPath = String.Empty

        lRemoteDirectoryPath = pRemoteDirectoryPath

        If lRemoteDirectoryPath.StartsWith("/") Then
            lRemoteDirectoryPath = lRemoteDirectoryPath.Substring(1)
        End If

        ' The helper is disposed when the Using block ends. The cached log text is written inside
        ' that block, after the last upload.
        Using lHelper = New SharePointHighTrustAddInHelper(Me.Url, Me.ClientId, Me.Certificate, Me.CertificatePassword.PlainText, RuntimeContext.UserAgent, AddressOf LogWriter.WriteDebug)

            lLogBuilder.AppendLine("UPLOAD PATHS:")

            For Each lFileSystemItem In pFiles
                ' Each file's bytes are wrapped in a MemoryStream that stays open only for its own
                ' upload call.
                Using lFileStream = New MemoryStream(lFileSystemItem.Content)
                    Dim lFileWrapper As SharePointHighTrustAddInHelper.FileWrapper

                    lFileWrapper = New SharePointHighTrustAddInHelper.FileWrapper(lFileStream, lFileSystemItem.Name)
                    lHelper.UploadFiles({lFileWrapper}, pDocumentLibraryOrServerRelativeUrl, lRemoteDirectoryPath)
                End Using

                ' The log line uses the directory after the leading slash was stripped, in the
                ' form "library:dir/name".
                lLogBuilder.AppendLine($"{pDocumentLibraryOrServerRelativeUrl}:{lRemoteDirectoryPath}/{lFileSystemItem.Name}")
            Next

            Me.CachedExecutionLogEntryAdditionalInformation = lLogBuilder.ToString()
        End Using
    End Sub

    ''' <summary>
    ''' Authenticates with Username and Password through a CSOM ClientContext. It walks or creates
    ''' the folder chain under the web's root folder, then adds each file to the last folder with
    ''' overwrite enabled.
    ''' </summary>
    Private Sub UploadToOnPremiseSharePoint(pFiles As IEnumerable(Of MemoryFile), pRemoteDirectoryPath As String)
        Dim lPasswordSecureString As SecureString
        Dim lLogBuilder As StringBuilder
        Dim lTargetFolder As Folder
        Dim lFileCreationInformation As FileCreationInformation
        Dim lRemoteDirectoryPath As String

        lPasswordSecureString = Nothing
        lLogBuilder = New StringBuilder
        lTargetFolder = Nothing
        lFileCreationInformation = Nothing
        lRemoteDirectoryPath = String.Empty

        ' NetworkCredential takes the password as a SecureString, so the plain text is copied into
        ' one character by character. An empty password produces an empty SecureString.
        lPasswordSecureString = New SecureString()
        For Each lChar In Me.Password.PlainText
            lPasswordSecureString.AppendChar(lChar)
        Next

        lRemoteDirectoryPath = pRemoteDirectoryPath

        Using lClientContext As ClientContext = New ClientContext(Me.Url)
            lClientContext.AuthenticationMode = ClientAuthenticationMode.Default
            lClientContext.Credentials = New System.Net.NetworkCredential(Me.Username, lPasswordSecureString)

            ' The root folder is loaded together with its Files and Folders, because the child
            ' lookup enumerates the Folders collection.
            lTargetFolder = Me.LoadSharePointFolder(lClientContext, lClientContext.Web.RootFolder)

            If lRemoteDirectoryPath.StartsWith("/") Then
                lRemoteDirectoryPath = lRemoteDirectoryPath.Substring(1)
            End If

            ' Each segment descends one level and creates the folder when it is missing. Empty
            ' segments are skipped, so "A//B" visits only A and B, and an empty path leaves the
            ' root as the target.
            For Each lFolderName In lRemoteDirectoryPath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                lTargetFolder = Me.LoadOrAddAndLoadSharePointFolder(lClientContext, lTargetFolder, lFolderName)
            Next

            lLogBuilder.AppendLine("UPLOAD PATHS:")

            For Each lFileSystemItem In pFiles
                Using lFileStream = New MemoryStream(lFileSystemItem.Content)
                    lFileCreationInformation = New FileCreationInformation
                    lFileCreationInformation.ContentStream = lFileStream
                    ' An existing file with the same name in the target folder is replaced instead
                    ' of causing a failure.
                    lFileCreationInformation.Overwrite = True
                    lFileCreationInformation.Url = lFileSystemItem.Name
                    lTargetFolder.Files.Add(lFileCreationInformation)

                    ' Each file is sent in its own ExecuteQuery while its stream is still open.
                    ' Files uploaded before a failing one remain on the server.
                    lClientContext.ExecuteQuery()
                End Using
                lLogBuilder.AppendLine(lRemoteDirectoryPath & "/" & lFileSystemItem.Name)
            Next

            Me.CachedExecutionLogEntryAdditionalInformation = lLogBuilder.ToString()
        End Using
    End Sub

    ''' <summary>
    ''' Loads the folder together with its Files and Folders collections in one round trip, and
    ''' returns the same object.
    ''' </summary>
    Private Function LoadSharePointFolder(pClientContext As ClientContext, pFolder As Folder) As Folder
        With pClientContext
            .Load(pFolder)
            .Load(pFolder.Files)
            .Load(pFolder.Folders)

            .ExecuteQuery()
        End With

        Return pFolder
    End Function

    ''' <summary>
    ''' Matches child names case-insensitively by lowercasing both sides. This requires
    ''' pParentFolder.Folders to be loaded already. Returns Nothing when no child matches.
    ''' </summary>
    Private Function LoadSharePointFolder(pClientContext As ClientContext, pParentFolder As Folder, pFolderName As String) As Folder
        For Each lChildFolder In pParentFolder.Folders
            If lChildFolder.Name.ToLower() = pFolderName.ToLower() Then
                Return Me.LoadSharePointFolder(pClientContext, lChildFolder)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Either returns the existing child or creates it. A newly created folder is loaded with its
    ''' Folders, so the next path segment can look up its children.
    ''' </summary>
    Private Function LoadOrAddAndLoadSharePointFolder(pClientContext As ClientContext, pParentFolder As Folder, pFolderName As String) As Folder
        Dim lFolder As Folder

        lFolder = Nothing

        lFolder = Me.LoadSharePointFolder(pClientContext, pParentFolder, pFolderName)

        If lFolder IsNot Nothing Then
            Return lFolder
        Else
            lFolder = pParentFolder.Folders.Add(pFolderName)

            ' The first ExecuteQuery creates the folder on the server. The second one loads its
            ' properties and subfolder collection.
            pClientContext.ExecuteQuery()

            pClientContext.Load(lFolder)
            pClientContext.Load(lFolder.Folders)

            pClientContext.ExecuteQuery()

            Return lFolder
        End If
    End Function

#End Region

#Region "Protected overridden methods"

    ''' <summary>
    ''' Opens a log group for the upload. Url is the message argument, which stays empty for the
    ''' online modes.
    ''' </summary>
    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
        Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Notification.NotificationType.Information,
                                     "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.UploadingContentToSharePoint.Message@]",
                                     New LocalizableString() {Me.Url}, String.Empty, String.Empty)
    End Function

    ''' <summary>
    ''' Closes the log group and attaches the upload paths cached by whichever upload routine ran in
    ''' this execution.
    ''' </summary>
    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
        Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Notification.NotificationType.Information,
                                     "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedUploadingContentToSharePoint.Message@]",
                                     New LocalizableString() {}, Me.CachedExecutionLogEntryAdditionalInformation, String.Empty)
    End Function

#End Region

End Class
End Namespace
