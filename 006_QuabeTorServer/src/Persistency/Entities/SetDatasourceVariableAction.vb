' Evaluates an expression and writes the result into a named variable of a datasource, bracketing
' the work with a pair of grouped execution log entries. ExecuteAction evaluates the value, stores
' a text summary of it in the current task execution context, then hands the value to that
' datasource's connector. The finish log entry reads the summary back from the context, so it
' reflects the value only when built after ExecuteAction in the same context.
Imports QuabeTor.Server.Data.Notification
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
<Action(ActionHierarchyType.FullActionHierarchy, ActionHierarchyType.PreparationActionHierarchy)>
Friend Class SetDatasourceVariableAction
  Inherits Action

  <EntityProperty()>
  Friend Property DatasourceVariable As DatasourceVariableReference = Nothing

  <EntityProperty()>
  Friend Property Value As Expression = Nothing

  ''' <summary>
  ''' The summary is kept in the task execution context under a fixed key rather than on the
  ''' instance, so all instances of this action running in one context share one slot and the latest
  ''' write wins.
  ''' </summary>
  Private Property CachedExecutionLogEntryAdditionalInformation As String
    Get
      Return CType(TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation"), String)
    End Get

    Set(value As String)
      TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = value
    End Set
  End Property

  Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
    ' Reads DatasourceVariable without a Nothing check, so it must be assigned before a caption is
    ' requested.
    Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType, "Action"), CType(DatasourceVariable.VariableName, Localization.LocalizableString), CType(DatasourceVariable.Datasource.Name, Localization.LocalizableString))
  End Function

  Friend Overrides Function ExecuteAction() As Boolean
    Dim lVariableValue As Object = Nothing
    Dim lTaskExecutionContext As TaskExecutionContext = TaskExecutionContext.Current

    ' Value defaults to Nothing and is dereferenced here, so it must be set before execution.
    lVariableValue = Value.EvaluateScalar()
    ' A Nothing result is logged with an empty value and type, and the
    ' variable is still set. Example text: "VALUE:", "42", a blank line, "VALUE TYPE:", "Int32".
    CachedExecutionLogEntryAdditionalInformation = "VALUE:" & Environment.NewLine & If(lVariableValue Is Nothing, String.Empty, lVariableValue.ToString) & Environment.NewLine & Environment.NewLine & "VALUE TYPE:" & Environment.NewLine & If(lVariableValue Is Nothing, String.Empty, lVariableValue.GetType.Name)
    ' The connector is looked up from the current context for this variable's datasource on every
    ' execution.
    lTaskExecutionContext.GetDatasourceConnector(Me.DatasourceVariable.Datasource).SetVariableValue(DatasourceVariable.VariableName, lVariableValue)

    ' Only True is ever returned, so any failure reaches the caller as an exception.
    Return True
  End Function

  Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
    ' Opens a log group that the finish entry closes, with the variable name and datasource name
    ' as message arguments.
    Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, NotificationType.Information, "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.SettingVariableValueInDatasource.Message@]", New Localization.LocalizableString() {CType(DatasourceVariable.VariableName, Localization.LocalizableString), CType(DatasourceVariable.Datasource.Name, Localization.LocalizableString)}, String.Empty, String.Empty)
  End Function

  Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
    ' The message takes no arguments; the cached value summary goes in as the additional
    ' information.
    Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, NotificationType.Information, "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedSettingVariableValueInDatasource.Message@]", New Localization.LocalizableString() {}, CachedExecutionLogEntryAdditionalInformation, String.Empty)
  End Function
End Class
End Namespace
