' Uploads the files behind a content reference to a Google Drive through a connector built from a
' client e-mail and a private key. ExecuteAction turns the evaluated RemotePath into a directory
' and names, and gathers one file or many into a single list. UploadToGoogleDrive finds the drive
' by its evaluated name, then creates or replaces each file in the target folder. Its report lines
' go into the task execution context, which CreateFinishedExecutionLogEntry reads to close the log
' group opened by CreateStartExecutionLogEntry.
Imports QuabeTor.Server.Connectors.GoogleDrive
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports System.IO
Imports System.Text

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents an <see cref="Action"/> that is used for uploading
  ''' files to the Google Drive service.
  ''' </summary>
  <Execution.Action(ActionHierarchyType.FullActionHierarchy)>
  Friend Class UploadContentToGoogleDriveAction
    Inherits Action

    ''' <summary>
    ''' The secret starts as an encrypted empty string so PlainText can be read; DriveName and
    ''' RemotePath start as Nothing so validation flags them until they are set.
    ''' </summary>
    Public Sub New()
      ClientEMail = String.Empty
      PrivateKey = EncryptedString.FromPlainText(String.Empty)
      DriveName = Nothing
      FileDescription = Nothing
      ContentReference = New ContentReference
      RemotePath = Nothing
    End Sub

#Region "Properties"

    <EntityProperty()>
    Friend Property ClientEMail As String

    <EntityProperty(EntityPropertyFeature.InternalSecret)>
    Friend Property PrivateKey As EncryptedString

    <EntityProperty()>
    Friend Property DriveName As Expression

    <EntityProperty()>
    Friend Property FileDescription As Expression

    <EntityProperty()>
    Friend Property ContentReference As ContentReference

    ''' <summary>
    ''' The remote location which the content should be uploaded to.
    ''' </summary>
    <EntityProperty()>
    Friend Property RemotePath As Expression

#End Region

#Region "Contexts"

    ''' <summary>
    ''' This uses the same context key as the files.com upload action, so within one task execution
    ''' the finished log entry shows the text of the last upload.
    ''' </summary>
    Private Property CachedExecutionLogEntryAdditionalInformation As String
      Get
        Return TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation")
      End Get
      Set(value As String)
        TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = value
      End Set
    End Property

#End Region

#Region "Validation"

    ''' <summary>
    ''' See <see cref="Entity.CollectValidationMessages"/> for details.
    ''' </summary>
    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
      Dim privateKeyContent As New List(Of String)
      MyBase.CollectValidationMessages(pResult)
      If ClientEMail = String.Empty Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(ClientEMail)))
      End If
      If PrivateKey.PlainText = String.Empty Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(PrivateKey)))
      End If
      ' FileDescription is not checked here; when it is missing, the upload uses an empty
      ' description.
      If DriveName Is Nothing Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(DriveName)))
      End If
      If RemotePath Is Nothing Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(RemotePath)))
      End If
    End Sub

#End Region

#Region "Execution"

    Friend Overrides Function GetFormattedActionCaption() As LocalizableString
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"))
    End Function

    Friend Overrides Function ExecuteAction() As Boolean
      Dim remoteFilePath As String = String.Empty
      Dim remoteDirectoryPath As String = String.Empty
      Dim contentStructure As ContentReference.ContentReferenceContentStructure = ContentReference.GetContentStructure
      Dim singleFileWithoutNameContent As MemoryFile = Nothing
      Dim multipleFilesWithNameContent As New List(Of MemoryFile)
      Select Case contentStructure
        Case ContentReference.ContentReferenceContentStructure.SingleFileWithoutName
          singleFileWithoutNameContent = ContentReference.GetFiles.First
          ' The single-file case resolves names as in the files.com action: reports/daily plus an
          ' Extension of .pdf gives directory reports and name daily.pdf. The file is then added
          ' to the list so both cases share the one upload call below.
          remoteFilePath = RemotePath.EvaluateScalar(Of String)() & singleFileWithoutNameContent.Extension
          If remoteFilePath.Contains("/") Then
            remoteDirectoryPath = remoteFilePath.Substring(0, remoteFilePath.LastIndexOf("/"))
            singleFileWithoutNameContent.Name = remoteFilePath.Substring(remoteFilePath.LastIndexOf("/") + 1)
          Else
            singleFileWithoutNameContent.Name = remoteFilePath
          End If
          multipleFilesWithNameContent.Add(singleFileWithoutNameContent)
        Case ContentReference.ContentReferenceContentStructure.MultipleFilesWithName
          multipleFilesWithNameContent.AddRange(ContentReference.GetFiles)
          remoteDirectoryPath = RemotePath.EvaluateScalar(Of String)()
          ' Removes a single trailing slash, so the folder paths out/ and out reach the connector
          ' in the same form.
          If remoteDirectoryPath.EndsWith("/") Then
            remoteDirectoryPath = remoteDirectoryPath.Substring(0, remoteDirectoryPath.Length - 1)
          End If
      End Select

      ' This runs for every structure. When no case matched, the list is empty: the connector and
      ' drive lookup still run, the loop does nothing, the log text holds only its heading, and
      ' True is returned.
      UploadToGoogleDrive(multipleFilesWithNameContent, remoteDirectoryPath)
      Return True
    End Function

    Private Sub UploadToGoogleDrive(pFiles As IEnumerable(Of MemoryFile), pRemoteDirectoryPath As String)
      Dim uploadPaths As StringBuilder
      Dim privateKeyText As String = String.Empty
      Dim emailAddress As String = String.Empty
      Dim driveConnector As GoogleDriveConnector = Nothing
      Dim driveNameText As String = String.Empty
      Dim fileDescriptionText As String = String.Empty
      Dim targetDrive As GoogleDrive = Nothing
      Dim folderId As String = String.Empty
      Dim existingGoogleFile As GoogleFile = Nothing
      Dim resultGoogleFile As GoogleFile = Nothing
        ' The stored key may hold literal backslash-n pairs, as key text kept on one line does;
        ' these are turned into real line breaks before the connector receives the key.
        privateKeyText = PrivateKey.PlainText.Replace("\n", Environment.NewLine)
        emailAddress = ClientEMail
        driveConnector = New GoogleDriveConnector(privateKeyText, emailAddress)

        driveNameText = DriveName.EvaluateScalar(Of String)()
        If FileDescription IsNot Nothing Then fileDescriptionText = FileDescription.EvaluateScalar(Of String)()

        targetDrive = driveConnector.GetGoogleDrive(driveNameText)
        uploadPaths = New StringBuilder
        uploadPaths.AppendLine("UPLOAD PATHS:")
        For Each contentFile In pFiles
          ' Resolves the folder ID from the directory path on each pass, then looks for a file of
          ' the same name in that folder to choose between creating and updating.
          folderId = driveConnector.EnsureFolderExists(targetDrive.Id, pRemoteDirectoryPath)
          existingGoogleFile = driveConnector.GetExistingFile(targetDrive.Id, folderId, contentFile.Name)
          Using uploadFileStream As New MemoryStream(contentFile.Content)
            ' A new file is uploaded with the unconverted type, while an existing one is replaced
            ' in place by its ID; each case writes its own report line with the file ID.
            If existingGoogleFile Is Nothing Then
              resultGoogleFile = driveConnector.UploadFile(contentFile.Name, folderId, uploadFileStream, TargetGoogleDriveFileType.UnknownOrDontConvert, fileDescriptionText)
              uploadPaths.AppendLine($"Uploaded file '{contentFile.Name}' ('{resultGoogleFile.Id}') to '{pRemoteDirectoryPath}'")
            Else
              resultGoogleFile = driveConnector.UpdateFile(existingGoogleFile.Id, uploadFileStream, fileDescriptionText)
              uploadPaths.AppendLine($"Updated file '{contentFile.Name}' ('{existingGoogleFile.Id}') at '{pRemoteDirectoryPath}'")
            End If
          End Using
        Next
      ' Only reached when every file went through; an exception from the connector leaves the
      ' cached text unchanged.
      CachedExecutionLogEntryAdditionalInformation = uploadPaths.ToString()
    End Sub

    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.UploadingContentToGoogleDrive.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
    End Function

    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.FinishedUploadingContentToGoogleDrive.Message@]", New LocalizableString() {}, CachedExecutionLogEntryAdditionalInformation, String.Empty)
    End Function

#End Region

  End Class
End Namespace
