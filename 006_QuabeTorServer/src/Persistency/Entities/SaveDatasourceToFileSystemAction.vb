' Workflow action that evaluates a path expression at run time and asks the current task's
' connector for the chosen datasource to save it to that file. ExecuteAction resolves the path,
' stores it as log text in the task execution context, and then calls SaveToFile. The finished log
' entry reads that stored text back as its additional information. Validation rejects the action
' when the datasource or the path expression is missing. The caption and start entry both read
' Datasource.Name, so they need a datasource to be set.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
<Action(ActionHierarchyType.FullActionHierarchy)>
Friend Class SaveDatasourceToFileSystemAction
  Inherits Action

  <EntityProperty()>
  Friend Property Datasource As Datasource = Nothing

  <EntityProperty()>
  Friend Property FilePath As Expression = Nothing

  ''' <summary>
  ''' The value lives in the current task execution context under a fixed key rather than in a
  ''' field. The save and set-variable actions in this document use the same key, so each write
  ''' replaces what the previous action stored.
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

    ' The path is evaluated on every execution, so it can change from run to run. The log text is
    ' stored before the save call, so the path is already recorded even if SaveToFile throws.
    lFilePath = FilePath.EvaluateScalar(Of String)
    CachedExecutionLogEntryAdditionalInformation = "FILE PATH:" & Environment.NewLine & lFilePath
    lTaskExecutionContext.GetDatasourceConnector(Datasource).SaveToFile(lFilePath)

    Return True
  End Function

  Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
    Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.SavingDatasourceToFileSystem.Message@]", New Localization.LocalizableString() {CType(Datasource.Name, Localization.LocalizableString)}, String.Empty, String.Empty)
  End Function

  Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
    Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedSavingDatasourceToFileSystem.Message@]", New Localization.LocalizableString() {}, CachedExecutionLogEntryAdditionalInformation, String.Empty)
  End Function
End Class
End Namespace
