' Uploads the files behind a content reference to files.com with an API key, and logs each remote
' path it writes. ExecuteAction asks the content reference for its structure, turns the evaluated
' RemotePath into a directory and file names, and hands the files to UploadToFilesCom. The upload
' step writes its path list into the task execution context. CreateFinishedExecutionLogEntry reads
' that list to close the log group that CreateStartExecutionLogEntry opened. Validation requires a
' non-empty API key and a RemotePath expression.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports FilesCom
Imports System.IO
Imports System.Text

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents an <see cref="Action"/> that is used for uploading
  ''' files to the files.com service.
  ''' </summary>
  <Execution.Action(ActionHierarchyType.FullActionHierarchy)>
  Friend Class UploadContentToFilesComAction
    Inherits Action

    ''' <summary>
    ''' The key starts as an encrypted empty string and RemotePath starts as Nothing, so validation
    ''' reports both until they are set, and ApiKey.PlainText can be read without a null check.
    ''' </summary>
    Public Sub New()
      ContentReference = New ContentReference
      ApiKey = EncryptedString.FromPlainText(String.Empty)
      RemotePath = Nothing
    End Sub

#Region "Properties"

    <EntityProperty()>
    Friend Property ContentReference As ContentReference

    <EntityProperty(EntityPropertyFeature.InternalSecret)>
    Friend Property ApiKey As EncryptedString

    ''' <summary>
    ''' The remote location which the content should be uploaded to.
    ''' </summary>
    <EntityProperty()>
    Friend Property RemotePath As Expression

#End Region

#Region "Contexts"

    ''' <summary>
    ''' This value lives in the current task execution context under a fixed key rather than in a
    ''' field, so the text written during the upload is what the finished log entry reads in the
    ''' same execution; the Google Drive upload action uses the same key.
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
      MyBase.CollectValidationMessages(pResult)
      If ApiKey.PlainText = String.Empty Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(ApiKey)))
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
          ' In the single-file case the file has no name of its own, so RemotePath supplies it. If
          ' RemotePath evaluates to reports/daily and the Extension is .pdf, remoteFilePath is
          ' reports/daily.pdf, the directory is reports and the name is daily.pdf. With no slash
          ' the directory stays empty and the upload path becomes /daily.pdf.
          remoteFilePath = RemotePath.EvaluateScalar(Of String)() & singleFileWithoutNameContent.Extension
          If remoteFilePath.Contains("/") Then
            remoteDirectoryPath = remoteFilePath.Substring(0, remoteFilePath.LastIndexOf("/"))
            singleFileWithoutNameContent.Name = remoteFilePath.Substring(remoteFilePath.LastIndexOf("/") + 1)
          Else
            singleFileWithoutNameContent.Name = remoteFilePath
          End If
          UploadToFilesCom(remoteDirectoryPath, {singleFileWithoutNameContent})
        Case ContentReference.ContentReferenceContentStructure.MultipleFilesWithName
          multipleFilesWithNameContent.AddRange(ContentReference.GetFiles)
          remoteDirectoryPath = RemotePath.EvaluateScalar(Of String)()
          ' Drops one trailing slash so the path built in UploadToFilesCom has no double slash;
          ' for example, out/ becomes out.
          If remoteDirectoryPath.EndsWith("/") Then
            remoteDirectoryPath = remoteDirectoryPath.Substring(0, remoteDirectoryPath.Length - 1)
          End If
          UploadToFilesCom(remoteDirectoryPath, multipleFilesWithNameContent)
      End Select

      ' Any other content structure matches no case, so nothing is uploaded and True is still
      ' returned; upload failures surface as exceptions from UploadToFilesCom instead.
      Return True
    End Function

    Private Sub UploadToFilesCom(pRemoteDirectoryPath As String, pFiles As IEnumerable(Of MemoryFile))
      Dim clientConfiguration As New FilesConfiguration
      Dim filesParams As New Dictionary(Of String, Object)
      Dim uploadPaths As New StringBuilder
      ' With no files, no client is built and the cached log text is not written.
      If pFiles.Count = 0 Then Exit Sub

      clientConfiguration.ApiKey = ApiKey.PlainText
      Dim filesComClient As New FilesClient(clientConfiguration)

      uploadPaths.AppendLine("UPLOAD PATHS:")
      ' Asks files.com to create any missing parent folders of the target path.
      filesParams("mkdir_parents") = True
      For Each contentFile In pFiles
        Using uploadFileStream As New MemoryStream(contentFile.Content)
          Dim uploadFileTask = Models.RemoteFile.UploadFile($"{pRemoteDirectoryPath}/{contentFile.Name}", uploadFileStream, uploadFileStream.Length, DateTime.Now, Nothing, filesParams)
          ' Blocks until the upload task finishes. A false result stops the loop with an
          ' exception, which leaves the files already sent in place and the path list unrecorded.
          uploadFileTask.Wait()
          If Not uploadFileTask.Result Then
            Throw New Exception("The upload of a file has failed.")
          End If
          uploadPaths.AppendLine($"{pRemoteDirectoryPath}/{contentFile.Name}")
        End Using
      Next
      CachedExecutionLogEntryAdditionalInformation = uploadPaths.ToString()
    End Sub

    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.UploadingContentToFilesCom.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
    End Function

    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.FinishedUploadingContentToFilesCom.Message@]", New LocalizableString() {}, CachedExecutionLogEntryAdditionalInformation, String.Empty)
    End Function

#End Region

  End Class
End Namespace
