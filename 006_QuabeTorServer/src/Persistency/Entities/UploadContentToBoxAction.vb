' Uploads the files of a content reference to a Box folder path, signing in as the enterprise's
' service account through a JWT app configuration built from the stored credentials. ExecuteAction
' turns the evaluated remote path into a target directory and file names. UploadToBox then walks
' or creates each folder segment from the Box root, deletes same-named files and uploads. The
' uploaded paths are kept in the current task execution context, so the closing log entry depends
' on ExecuteAction having run first in that context.
Imports System.Collections.Immutable
Imports System.IO
Imports System.Text
Imports System.Text.Json.Nodes
Imports Box.V2
Imports Box.V2.Config
Imports Box.V2.JWTAuth
Imports Box.V2.Models
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
 <Action(ActionHierarchyType.FullActionHierarchy)>
 Friend Class UploadContentToBoxAction
  Inherits Entities.Action

  ''' <summary>
  ''' Starts each secret as an encrypted empty string rather than Nothing, so the PlainText checks
  ''' in CollectValidationMessages have a value to compare; RemotePath stays Nothing until set,
  ''' which validation reports.
  ''' </summary>
  Public Sub New()
   Me.ClientId = String.Empty
   Me.ClientSecret = EncryptedString.FromPlainText(String.Empty)
   Me.PublicKeyId = String.Empty
   Me.PrivateKey = EncryptedString.FromPlainText(String.Empty)
   Me.Passphrase = EncryptedString.FromPlainText(String.Empty)
   Me.EnterpriseId = String.Empty
   Me.ContentReference = New ContentReference
   Me.RemotePath = Nothing
  End Sub

  <EntityProperty()> Friend Property ClientId As String
  <EntityProperty(EntityPropertyFeature.InternalSecret)> Friend Property ClientSecret As EncryptedString
  <EntityProperty()> Friend Property PublicKeyId As String
  <EntityProperty(EntityPropertyFeature.InternalSecret)> Friend Property PrivateKey As EncryptedString
  <EntityProperty(EntityPropertyFeature.InternalSecret)> Friend Property Passphrase As EncryptedString
  <EntityProperty()> Friend Property EnterpriseId As String
  <EntityProperty()> Friend Property ContentReference As ContentReference
  <EntityProperty()> Friend Property RemotePath As Expression

  ''' <summary>
  ''' Kept in TaskExecutionContext.Current instead of a field, so the list written by UploadToBox is
  ''' read back by CreateFinishedExecutionLogEntry for the same run; the Dropbox action uses the
  ''' same key.
  ''' </summary>
  Private Property CachedExecutionLogEntryAdditionalInformation As String
   Get
    Return TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation")
   End Get

   Set(ByVal value As String)
    TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = value
   End Set
  End Property

  Protected Overrides Sub CollectValidationMessages(ByVal pResult As EntityValidationResult)
   Dim Messages As New List(Of String)

   MyBase.CollectValidationMessages(pResult)

   ' Every check runs, so several empty credentials are reported together, one message each.
   If Me.ClientId = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.ClientId)))
   If Me.ClientSecret.PlainText = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.ClientSecret)))
   If Me.PublicKeyId = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.PublicKeyId)))
   If Me.PrivateKey.PlainText = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.PrivateKey)))
   If Me.Passphrase.PlainText = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.Passphrase)))
   If Me.RemotePath Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.RemotePath)))
  End Sub

  Friend Overrides Function GetFormattedActionCaption() As LocalizableString
   Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), NameOf(Action)))
  End Function

  Friend Overrides Function ExecuteAction() As Boolean
   Dim Path As String = String.Empty
   Dim RemoteDirectoryPath As String = String.Empty
   Dim File As MemoryFile = Nothing
   Dim Files As New List(Of MemoryFile)

   ' Only these two structures are handled; any other leaves Files and the directory path empty,
   ' so UploadToBox still signs in but uploads nothing.
   Select Case Me.ContentReference.GetContentStructure
    Case ContentReference.ContentReferenceContentStructure.SingleFileWithoutName
     File = Me.ContentReference.GetFiles().First
     ' Example: if RemotePath evaluates to "out/report" and Extension is ".pdf", Path is
     ' "out/report.pdf", the directory becomes "out" and the file is renamed "report.pdf"; without
     ' a slash the whole path is the name and the file lands in the Box root.
     Path = Me.RemotePath.EvaluateScalar(Of String)() & File.Extension
     If Path.Contains("/") Then
      RemoteDirectoryPath = Path.Substring(0, Path.LastIndexOf("/"))
      File.Name = Path.Substring(Path.LastIndexOf("/") + 1)
     Else
      File.Name = Path
     End If
     Files.Add(File)
    Case ContentReference.ContentReferenceContentStructure.MultipleFilesWithName
     Files.AddRange(Me.ContentReference.GetFiles())
     RemoteDirectoryPath = Me.RemotePath.EvaluateScalar(Of String)()
     ' Here the path names a directory; one trailing slash is dropped so the later split yields no
     ' empty last segment, e.g. "out/data/" becomes "out/data".
     If RemoteDirectoryPath.EndsWith("/") Then RemoteDirectoryPath = RemoteDirectoryPath.Substring(0, RemoteDirectoryPath.Length - 1)
   End Select

   Me.UploadToBox(Files, RemoteDirectoryPath)

   Return True
  End Function

  Private Sub UploadToBox(ByVal pFiles As IEnumerable(Of MemoryFile), ByVal pRemoteDirectoryPath As String)
   Dim AccessToken As String = String.Empty
   Dim Client As BoxClient = Nothing
   Dim AppUserClient As BoxClient = Nothing
   Dim UserId As String = String.Empty
   Dim BoxSettingsJson As JsonObject = Nothing
   Dim ConfigFromJson As BoxConfig = Nothing
   Dim BoxAuthUserApp As BoxJWTAuth = Nothing
   Dim RootDirectory As BoxRequestEntity = Nothing
   Dim CurrentDirectory As BoxFolderRequest = Nothing
   Dim File As BoxFileRequest = Nothing
   Dim RemoteDirectoryPath As String = String.Empty
   Dim UploadedFilesLog As New StringBuilder
   Dim AlreadyExists As Boolean = False

   '-- create the client that will access Box

   BoxSettingsJson = New JsonObject()
   ' Mirrors the Box app settings JSON layout so BoxConfigBuilder can parse it; the secrets are
   ' decrypted to plain text inside this in-memory object.
   BoxSettingsJson("boxAppSettings") = New JsonObject()
   BoxSettingsJson("boxAppSettings")("clientID") = Me.ClientId
   BoxSettingsJson("boxAppSettings")("clientSecret") = Me.ClientSecret.PlainText
   BoxSettingsJson("boxAppSettings")("appAuth") = New JsonObject()
   BoxSettingsJson("boxAppSettings")("appAuth")("publicKeyID") = Me.PublicKeyId
   BoxSettingsJson("boxAppSettings")("appAuth")("privateKey") = Me.PrivateKey.PlainText
   BoxSettingsJson("boxAppSettings")("appAuth")("passphrase") = Me.Passphrase.PlainText
   BoxSettingsJson("enterpriseID") = Me.EnterpriseId

   ConfigFromJson = BoxConfigBuilder.CreateFromJsonString(BoxSettingsJson.ToString()).Build()
   BoxAuthUserApp = New BoxJWTAuth(ConfigFromJson)
   ' The enterprise admin token lets the client act as the app's service account; each Box call
   ' here is resolved with Await() before the next step.
   AccessToken = BoxAuthUserApp.AdminTokenAsync().Await()
   Client = BoxAuthUserApp.AdminClient(AccessToken)

   '-- get the directory in which to upload the files; create it if needed

   RemoteDirectoryPath = If(pRemoteDirectoryPath.StartsWith("/"), pRemoteDirectoryPath.Substring(1), pRemoteDirectoryPath)
   ' Folder id 0 is the Box root; this one object serves as the cursor, its Id moved down one
   ' segment per pass, and ends as the upload target.
   RootDirectory = New BoxRequestEntity With {.Id = 0}
   If RemoteDirectoryPath <> String.Empty Then
    For Each Directory As String In RemoteDirectoryPath.Split("/")
     CurrentDirectory = New BoxFolderRequest
     CurrentDirectory.Parent = RootDirectory
     CurrentDirectory.Name = Directory
     '-- check if the directory already exists
     AlreadyExists = False
     ' Any entry with a matching name counts, whatever its type, and only the entries returned by
     ' this single listing call are searched.
     For Each Item In Client.FoldersManager.GetFolderItemsAsync(RootDirectory.Id, Integer.MaxValue, 0, Nothing).Await().Entries
      If Item.Name = Directory Then
       RootDirectory.Id = Item.Id
       AlreadyExists = True
       Exit For
      End If
     Next

     '-- if the directory does not exist then create it
     If Not AlreadyExists Then
      ' CurrentDirectory.Parent points at the cursor, whose Id still holds the parent folder at
      ' this moment, so the folder is created there before the cursor moves into it.
      RootDirectory.Id = Client.FoldersManager.CreateAsync(CurrentDirectory).Await().Id
     End If
    Next
   End If

   '-- upload all files

   UploadedFilesLog.AppendLine("UPLOAD PATHS:")
   For Each F In pFiles
    Using Ms As New MemoryStream(F.Content)
     File = New BoxFileRequest
     File.Name = F.Name
     File.Parent = RootDirectory
     '-- Check if the file already exists and delete it if it does so we don't get an exception while uploading it.
     For Each Item In Client.FoldersManager.GetFolderItemsAsync(RootDirectory.Id, Integer.MaxValue, 0, Nothing).Await().Entries
      ' Only the first same-named entry is deleted, and the folder is listed again for every file.
      If Item.Name = F.Name Then
       Client.FilesManager.DeleteAsync(Item.Id).Await()
       Exit For
      End If
     Next

     Client.FilesManager.UploadAsync(File, Ms).Await()
     ' Logged paths use the directory without its leading slash, e.g. "out/report.pdf", or
     ' "/report.pdf" for the root.
     UploadedFilesLog.AppendLine($"{RemoteDirectoryPath}/{F.Name}")
    End Using
   Next

   ' The header line is stored even when no file was uploaded.
   Me.CachedExecutionLogEntryAdditionalInformation = UploadedFilesLog.ToString()

  End Sub

  Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
   Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.UploadingContentToBox.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
  End Function

  Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
   ' Closes the log group and attaches the cached upload list as additional information.
   Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.FinishedUploadingContentToBox.Message@]", New LocalizableString() {}, Me.CachedExecutionLogEntryAdditionalInformation, String.Empty)
  End Function

 End Class
End Namespace
