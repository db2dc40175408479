' Uploads the files of a content reference to Dropbox, using a stored refresh token together with
' the shared app key and secret. ExecuteAction derives the target directory and file names from
' the evaluated remote path, resolves the account's root namespace and uploads each file through a
' client rooted there, overwriting existing files. The uploaded paths are cached in the current
' task execution context for the closing log entry, so that entry needs ExecuteAction to have run
' first.
Imports System.IO
Imports System.Text
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Localization.LocalizationSupporter
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports Dropbox.Api
Imports Dropbox.Api.Common
Imports Dropbox.Api.Files
Imports Dropbox.Api.FileProperties
Imports Dropbox.Api.Users

Namespace Persistency.Entities
 <Action(ActionHierarchyType.FullActionHierarchy)>
 Friend Class UploadContentToDropboxAction
  Inherits Entities.Action

  ''' <summary>
  ''' Secrets start as encrypted empty strings so validation can read PlainText; RemotePath stays
  ''' Nothing until configured.
  ''' </summary>
  Public Sub New()
   AccountId = String.Empty
   RefreshToken = EncryptedString.FromPlainText(String.Empty)
   RemotePath = Nothing
  End Sub

  <EntityProperty()> Friend Property ContentReference As New ContentReference
  <EntityProperty()> Friend Property AccountId As String
  <EntityProperty(EntityPropertyFeature.InternalSecret)> Friend Property RefreshToken As EncryptedString
  <EntityProperty()> Friend Property RemotePath As Expression
  ''' <summary>
  ''' Shared by all instances and passed with the refresh token to the DropboxClient constructor.
  ''' </summary>
  Friend Shared ReadOnly Property AppKey As String = "YOUR_DROPBOX_APP_KEY"
  Friend Shared ReadOnly Property AppSecret As String = "YOUR_DROPBOX_APP_SECRET"

  ''' <summary>
  ''' Lives in TaskExecutionContext.Current under the same key as the Box action, so ExecuteAction
  ''' can hand the upload list to CreateFinishedExecutionLogEntry.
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

   ' A missing account id or refresh token yields one combined message asking to link the account,
   ' not one message per property.
   If Me.AccountId = String.Empty OrElse Me.RefreshToken.PlainText = String.Empty Then pResult.AddValidationMessage(CreateDropboxAccountNeedsToBeLinkedValidationMessage())
   If Me.RemotePath Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.RemotePath)))
  End Sub

  Private Function CreateDropboxAccountNeedsToBeLinkedValidationMessage() As EntityValidationMessage
   Return New EntityValidationMessage(Me, New LocalizableString("[@Core.Entity.UploadContentToDropboxAction.ValidationMessage.DropboxAccountNeedsToBeLinked@]"))
  End Function

  Friend Overrides Function GetFormattedActionCaption() As LocalizableString
   Return New LocalizableString(GetEntityCaptionPhrase(Me.GetType(), NameOf(Action)))
  End Function

  ''' <summary>
  ''' Returns True on every path; content structures other than the two below leave Files empty, so
  ''' only the account lookup runs and the log holds just its header.
  ''' </summary>
  Friend Overrides Function ExecuteAction() As Boolean
   Dim Path As String = String.Empty
   Dim RemoteDirectoryPath As String = String.Empty
   Dim File As MemoryFile = Nothing
   Dim Files As New List(Of MemoryFile)
   Dim UploadedFilesLog As New StringBuilder
   Dim TeamNameSpaceId As String = String.Empty

   Select Case Me.ContentReference.GetContentStructure
    Case ContentReference.ContentReferenceContentStructure.SingleFileWithoutName
     File = Me.ContentReference.GetFiles().First
     ' Example: "out/report" with Extension ".pdf" gives directory "out" and file name
     ' "report.pdf"; without a slash the file goes to the root.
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
     If RemoteDirectoryPath.EndsWith("/") Then RemoteDirectoryPath = RemoteDirectoryPath.Substring(0, RemoteDirectoryPath.Length - 1)
   End Select

   Using Client As New DropboxClient(Me.RefreshToken.PlainText, AppKey, AppSecret)
    ' The account's root namespace id is read so the rooted client resolves paths from that root,
    ' which for team accounts covers the team space.
    With Client.Users.GetCurrentAccountAsync()
     .Wait()
     TeamNameSpaceId = .Result.RootInfo.RootNamespaceId
    End With

    Using RootedClient As DropboxClient = Client.WithPathRoot(New PathRoot.Root(TeamNameSpaceId))
     UploadedFilesLog.AppendLine("UPLOAD PATHS:")
     For Each F In Files
      Using FileStream As New MemoryStream(F.Content)
       ' A leading slash is added when missing because Dropbox paths are absolute: "out" becomes
       ' "/out/report.pdf" and an empty directory gives "/report.pdf"; Overwrite replaces an
       ' existing file of that name.
       RootedClient.Files.UploadAsync($"{If(RemoteDirectoryPath <> String.Empty AndAlso Not RemoteDirectoryPath.StartsWith("/"), $"/{RemoteDirectoryPath}", RemoteDirectoryPath)}/{F.Name}", WriteMode.Overwrite.Instance, False, Nothing, False, Nothing, False, Nothing, FileStream).Wait()
      End Using

      ' The log keeps the directory as evaluated, so it may lack the leading slash the upload
      ' used.
      UploadedFilesLog.AppendLine($"{RemoteDirectoryPath}/{F.Name}")
     Next

     Me.CachedExecutionLogEntryAdditionalInformation = UploadedFilesLog.ToString()

    End Using

   End Using

   Return True
  End Function

  Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
   Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, $"[@{GetEntityTypeRootNamespace(Me)}.Notification.UploadingContentToDropbox.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
  End Function

  Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
   Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, $"[@{GetEntityTypeRootNamespace(Me)}.Notification.FinishedUploadingContentToDropbox.Message@]", New LocalizableString() {}, CachedExecutionLogEntryAdditionalInformation, String.Empty)
  End Function

 End Class
End Namespace
