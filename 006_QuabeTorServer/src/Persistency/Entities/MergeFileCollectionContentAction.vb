Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

  ''' <summary>
  ''' Data object that represents a task action creating a report document by merging the report documents of a 
  ''' file collection in the execution context.
  ''' </summary>
  <Action(ActionHierarchyType.FullActionHierarchy)>
  Friend Class MergeFileCollectionContentAction

    Inherits ReportDocumentCreatingAction

#Region "Constructors"

    ''' <summary>
    ''' Creates a new instance of <see cref="MergeFileCollectionContentAction"/>.
    ''' </summary>
    Public Sub New()
      Me.FileCollectionName = String.Empty
      Me.FileType = FileType.AdobePdfDocument
      Me.NewReportDocumentName = String.Empty
      ' Starts as Nothing. Validation reports it, and ExecuteAction evaluates it without checking.
      Me.NewReportDocumentTitle = Nothing
    End Sub

#End Region

#Region "State"

    ''' <summary>
    ''' Gets or sets the name of the file collection whose files should be merged.
    ''' </summary>
    <EntityProperty()>
    Friend Property FileCollectionName As String

    ''' <summary>
    ''' Gets or sets the type of file to create out of the merged files.
    ''' </summary>
    <EntityProperty()>
    Friend Property FileType As FileType

    ''' <summary>
    ''' Gets or sets the name of the report document to which the resulting file should be added.
    ''' </summary>
    <EntityProperty()>
    Friend Property NewReportDocumentName As String

    ''' <summary>
    ''' Gets or sets the title of the new report document. 
    ''' </summary>
    <EntityProperty()>
    Friend Property NewReportDocumentTitle As Expression

#End Region

#Region "Execution"

    ''' <summary>
    ''' Validates the state of this entity and collects any validation issues.
    ''' </summary>
    ''' <param name="pResult">The result to which validation issues should be added.</param>
    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)

      MyBase.CollectValidationMessages(pResult)

      If Me.FileCollectionName = String.Empty Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("FileCollectionName"))
      End If

      If Me.NewReportDocumentName = String.Empty Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("NewReportDocumentName"))
      End If
      If Me.NewReportDocumentTitle Is Nothing Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("NewReportDocumentTitle"))
      End If

    End Sub

    ''' <summary>
    ''' Gets a formatted caption of this action using constant values and the definition of this action.
    ''' </summary>
    ''' <returns>The formatted caption.</returns>
    Friend Overrides Function GetFormattedActionCaption() As LocalizableString

      Return New LocalizableString(
        LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"),
        Me.FileCollectionName)

    End Function

    ''' <summary>
    ''' Executes the operation.
    ''' </summary>
    Friend Overrides Function ExecuteAction() As Boolean

      Dim vMemoryFiles As New List(Of MemoryFile)()
      Dim vNewReportDocument As ReportDocument = Nothing
      Dim vResultFile As MemoryFile = Nothing

      ' Files are copied into a new list in collection order. The merge and the password lookup
      ' below both depend on this order.
      vMemoryFiles.AddRange(Execution.TaskExecutionContext.Current.GetFileCollection(Me.FileCollectionName).Files)
      ' FileType is the requested output type. The document below takes its type from the merge
      ' result instead.
      vResultFile = Io.MemoryFile.Merge(vMemoryFiles, Me.FileType)

      ' Create result report document
      vNewReportDocument = New ReportDocument()
      vNewReportDocument.FileType = vResultFile.FileType
      vNewReportDocument.SetOriginMergeOperation()
      vNewReportDocument.Title = Me.NewReportDocumentTitle.EvaluateScalar(Of String)()
      vNewReportDocument.Content = vResultFile.Content
      vNewReportDocument.CreationDateTimeUtc = DateTime.UtcNow
      ' Stored under NewReportDocumentName, the same name reported before and after execution.
      Execution.TaskExecutionContext.Current.SetReportDocument(Me.NewReportDocumentName, vNewReportDocument)

      ' Only the first file's password is stored for the merged document; passwords on other files
      ' are not. First() throws InvalidOperationException when the collection has no files.
      If vMemoryFiles.First().Password <> String.Empty Then
        Execution.TaskExecutionContext.Current.StoreReportDocumentPassword(vNewReportDocument, vMemoryFiles.First().Password)
      End If

      ' Tags are set to an empty array rather than Nothing.
      vNewReportDocument.Tags = {}
      Return True

    End Function

    ''' <summary>
    ''' Creates the start log entry to log about the start of the execution.
    ''' </summary>
    ''' <returns>An execution log entry.</returns>
    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry

      Return New ExecutionLogEntry(
        ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup,
        Notification.NotificationType.Information,
        "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.MergingFileCollectionContent.Message@]",
        {Me.FileCollectionName}, String.Empty, String.Empty)

    End Function

    ''' <summary>
    ''' Creates the finish log entry to log about the finish of the execution.
    ''' </summary>
    ''' <returns>An execution log entry.</returns>
    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry

      Return New ExecutionLogEntry(
        ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup,
        Notification.NotificationType.Information,
        "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedMergingFileCollectionContent.Message@]",
        {}, String.Empty, String.Empty)

    End Function

    ''' <summary>
    ''' Gets the meta information of the report document created by the action
    ''' without starting the execution.
    ''' </summary>
    ''' <returns>The meta information of the report document.</returns>
    Protected Overrides Function GetReportDocumentCreationMetaInformation() As ReportDocumentCreationMetaInformation

      ' Reports the configured FileType before execution, since the result file's type is not yet
      ' known.
      Return ReportDocumentCreationMetaInformation.FromNormal(Me.NewReportDocumentName, Me.FileType)

    End Function

    ''' <summary>
    ''' Gets the report documents created by the action
    ''' after the execution.
    ''' </summary>
    ''' <returns>The meta information of the report documents created by the action.</returns>
    Friend Overrides Function GetCreatedReportDocumentInformation(pHierarchy As Execution.ActionHierarchy) As CreatedReportDocumentInformation

      ' Reports the configured name and FileType, not the type taken from the merge result.
      Return New CreatedReportDocumentInformation(Me.NewReportDocumentName, Me.FileType)

    End Function

#End Region

  End Class

End Namespace
