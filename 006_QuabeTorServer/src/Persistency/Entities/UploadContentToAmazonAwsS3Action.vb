' Uploads referenced content to an Amazon S3 bucket through the AWS SDK's TransferUtility.
' ExecuteAction resolves the region by its system name and evaluates the bucket name and remote
' path expressions. It builds an object key for each file, uploads the files and collects a text
' listing the bucket and keys. That text is kept in the task execution context, so the finished
' log entry can attach it. The start and finished entries open and close a log group around the
' execution.
Imports System.Text

Imports Amazon

Imports Amazon.S3.Transfer

Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  <ActionAttribute(ActionHierarchyType.FullActionHierarchy)>
  Friend Class UploadContentToAmazonAwsS3Action
    Inherits Action


#Region "Construction"

    Public Sub New()

      MyBase.New()

    End Sub

#End Region

#Region "Properties"

    <EntityProperty>
    Friend Property ContentReference As New ContentReference

    <EntityProperty>
    Friend Property RegionEndpoint As String = String.Empty

    <EntityProperty>
    Friend Property AccessKeyId As String = String.Empty

    <EntityProperty(EntityPropertyFeature.InternalSecret)>
    Friend Property SecretAccessKey As EncryptedString = EncryptedString.FromPlainText(String.Empty)

    <EntityProperty>
    Friend Property BucketName As Expression = Nothing

    <EntityProperty>
    Friend Property RemotePath As Expression = Nothing

    ''' <summary>
    ''' Kept in TaskExecutionContext.Current under a fixed key rather than in a field. The value
    ''' written by ExecuteAction is then read back by CreateFinishedExecutionLogEntry within the
    ''' same execution context.
    ''' </summary>
    Private Property CachedExecutionLogEntryAdditionalInformation As String
      Get
        Return CStr(TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation"))
      End Get
      Set(ByVal value As String)
        TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = value
      End Set
    End Property

#End Region

#Region "Methods"


#Region "Present"

    Friend Overrides Function GetFormattedActionCaption() As LocalizableString

      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType, "Action"))

    End Function

#End Region

#Region "Execution"

    Friend Overrides Function ExecuteAction() As Boolean

      Dim remoteFilePath As String = String.Empty
      Dim remoteDirectoryPath As String = String.Empty
      Dim contentFile As MemoryFile = Nothing
      Dim contentFiles As New List(Of MemoryFile)
      Dim selectedRegionEndpoint As Amazon.RegionEndpoint = Nothing
      Dim evaluatedBucketName As String = String.Empty
      Dim additionalInformation As New StringBuilder

      ' Linear search for the region whose SystemName equals the configured text, such as
      ' "eu-west-1". The loop stops at the first match.
      For Each currentRegionEndpoint As Amazon.RegionEndpoint In Amazon.RegionEndpoint.EnumerableAllRegions

        If currentRegionEndpoint.SystemName = Me.RegionEndpoint Then

          selectedRegionEndpoint = currentRegionEndpoint

          Exit For

        End If

      Next

      ' An empty or unknown region name ends the action with an exception before any expression is
      ' evaluated or any file is uploaded.
      If (selectedRegionEndpoint Is Nothing) Then

        Throw New Exception($"A region endpoint with system name '{ Me.RegionEndpoint }' does not exist.")

      End If

      evaluatedBucketName = Me.BucketName.EvaluateScalar(Of String)()

      additionalInformation.AppendLine("BUCKET NAME")
      additionalInformation.AppendLine(evaluatedBucketName)

      ' Only two content structures are handled. For any other structure contentFiles stays empty,
      ' nothing is uploaded, only the bucket name is logged, and the method still returns True.
      Select Case Me.ContentReference.GetContentStructure

        Case ContentReference.ContentReferenceContentStructure.SingleFileWithoutName

          contentFile = Me.ContentReference.GetFiles.First

          ' The remote path gives the key without its extension, and the file's extension is
          ' appended. For example, "reports/summary" with an extension ".pdf" gives
          ' "reports/summary.pdf". That key is then split into the directory "reports" and the
          ' name "summary.pdf".
          remoteFilePath = $"{ Me.RemotePath.EvaluateScalar(Of String)() }{ contentFile.Extension }"

          If remoteFilePath.Contains("/") Then

            remoteDirectoryPath = remoteFilePath.Substring(0, remoteFilePath.LastIndexOf("/"))

            ' Renames the MemoryFile returned by GetFiles to the last path segment, and that name
            ' becomes the last part of the uploaded key.
            contentFile.Name = remoteFilePath.Substring(remoteFilePath.LastIndexOf("/") + 1)

          Else

            ' Without a slash the whole path becomes the file name and the directory stays empty,
            ' so the object lands at the bucket root.
            contentFile.Name = remoteFilePath

          End If

          contentFiles.Add(contentFile)

        Case ContentReference.ContentReferenceContentStructure.MultipleFilesWithName

          contentFiles.AddRange(Me.ContentReference.GetFiles)

          ' Here the remote path is a directory and each file keeps its own name. One trailing
          ' slash is removed so that exactly one is added back below: "out/" becomes "out", then
          ' "out/".
          remoteDirectoryPath = Me.RemotePath.EvaluateScalar(Of String)()

          If remoteDirectoryPath.EndsWith("/") Then

            remoteDirectoryPath = remoteDirectoryPath.Substring(0, remoteDirectoryPath.Length - 1)

          End If

      End Select

      ' An empty directory gets no slash, so keys never start with "/".
      If (remoteDirectoryPath <> String.Empty) Then

        remoteDirectoryPath &= "/"

      End If

      additionalInformation.AppendLine()
      additionalInformation.AppendLine("REMOTE PATHS")

      ' The client is built from the access key ID and the decrypted secret key, and it is
      ' disposed after all uploads.
      Using fileTransferUtility As TransferUtility = New TransferUtility(Me.AccessKeyId, Me.SecretAccessKey.PlainText, selectedRegionEndpoint)

        For Each contentFile In contentFiles

          ' Each file's byte content is wrapped in a memory stream and uploaded under the key made
          ' of the directory and the file name. That same key is added to the log text.
          Using contentStream = New System.IO.MemoryStream(contentFile.Content)

            fileTransferUtility.Upload(contentStream, evaluatedBucketName, $"{ remoteDirectoryPath }{ contentFile.Name }")

            additionalInformation.AppendLine($"{ remoteDirectoryPath }{ contentFile.Name }")

          End Using

        Next

        ' Assigned only after every file has uploaded. If an upload throws, this line is not
        ' reached.
        Me.CachedExecutionLogEntryAdditionalInformation = additionalInformation.ToString

      End Using

      Return True

    End Function

#End Region

#Region "Logging"

    ''' <summary>
    ''' Opens an information log group. The matching close entry below carries the collected bucket
    ''' and key text as additional information.
    ''' </summary>
    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry

      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, $"[@{ LocalizationSupporter.GetEntityTypeRootNamespace(Me) }.Notification.UploadingContentToAmazonAWSS3.Message@]", {}, String.Empty, String.Empty)

    End Function

    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry

      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, $"[@{ LocalizationSupporter.GetEntityTypeRootNamespace(Me) }.Notification.FinishedUploadingContentToAmazonAWSS3.Message@]", {}, Me.CachedExecutionLogEntryAdditionalInformation, String.Empty)

    End Function

#End Region

#End Region

  End Class
End Namespace
