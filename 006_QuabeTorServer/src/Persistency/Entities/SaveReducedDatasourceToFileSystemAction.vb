' Workflow action that saves a reduced copy of a datasource to a file whose path comes from an
' expression evaluated at run time. ExecuteAction resolves the path and records it in the task
' execution context. It then calls SaveReducedAs on the connector that the current task holds for
' the datasource. The finished log entry picks up the recorded path as its additional information.
' Validation requires both the datasource and the path expression, and the caption and start entry
' dereference Datasource.Name.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
<Action(ActionHierarchyType.FullActionHierarchy)>
Friend Class SaveReducedDatasourceToFileSystemAction
  Inherits Action

  <EntityProperty()>
  Friend Property Datasource As Datasource = Nothing

  <EntityProperty()>
  Friend Property FilePath As Expression = Nothing

  ''' <summary>
  ''' This is stored in the task execution context, not in the instance. Its key is the one the
  ''' other actions here use, so it holds the text of whichever action wrote last in the current
  ''' task.
  ''' </summary>
  Private Property CachedExecutionLogEntryAdditionalInformation As String
    Get
      Return CType(TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation"), String)
    End Get

    Set(value As String)
      TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = value
    End Set
  End Property

  Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
    MyBase.CollectValidationMessages(pResult)

    If Datasource Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Datasource"))

    If FilePath Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("FilePath"))
  End Sub

  Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
    Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType, "Action"), CType(Datasource.Name, Localization.LocalizableString))
  End Function

  Friend Overrides Function ExecuteAction() As Boolean
    Dim lFilePath As String = String.Empty
    Dim lTaskExecutionContext As TaskExecutionContext = TaskExecutionContext.Current

    ' The path is evaluated anew on each run. The "FILE PATH:" text is written before
    ' SaveReducedAs is called, so the finished entry shows the intended path even if saving
    ' throws.
    lFilePath = FilePath.EvaluateScalar(Of String)
    CachedExecutionLogEntryAdditionalInformation = "FILE PATH:" & Environment.NewLine & lFilePath
    lTaskExecutionContext.GetDatasourceConnector(Datasource).SaveReducedAs(lFilePath)

    Return True
  End Function

  Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
    Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.SavingReducedDatasourceToFileSystem.Message@]", New Localization.LocalizableString() {CType(Datasource.Name, Localization.LocalizableString)}, String.Empty, String.Empty)
  End Function

  Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
    Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedSavingReducedDatasourceToFileSystem.Message@]", New Localization.LocalizableString() {}, CachedExecutionLogEntryAdditionalInformation, String.Empty)
  End Function
End Class
End Namespace
