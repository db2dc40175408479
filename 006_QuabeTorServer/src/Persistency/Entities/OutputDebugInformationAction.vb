' Defines a task action that evaluates a debug expression and shows the result in the execution
' log. ExecuteAction stores the value in the current task execution context under a fixed key, and
' the closing log entry reads it back as its additional information, so ExecuteAction has to run
' before the finished entry is created.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
  <Execution.ActionAttribute(ActionHierarchyType.FullActionHierarchy)>
  Friend Class OutputDebugInformationAction : Inherits Action
    'constructor
    Public Sub New()
      MyBase.New()
      Me.DebugInformation = Nothing
    End Sub
    '$DebugInformation
    <EntityProperty()>
    Friend Property DebugInformation As Expression
    ''' <summary>
    ''' Kept in TaskExecutionContext.Current rather than a field, so the value lives with the
    ''' running execution; all instances share the same key within one context.
    ''' </summary>
    Private Property CachedExecutionLogEntryAdditionalInformation As String
      Get
        Return CStr(TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation"))
      End Get
      Set(pValue As String)
        TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = pValue
      End Set
    End Property
    'methods
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)
      If Me.DebugInformation Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(DebugInformation)))
    End Sub
    Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
      Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), {})
    End Function
    Friend Overrides Function ExecuteAction() As Boolean
      ' Evaluates the expression as one string and prefixes a heading line, e.g. "x=5" becomes
      ' "DEBUG INFORMATION", a newline, then "x=5"; DebugInformation must be set, as validation
      ' requires.
      Me.CachedExecutionLogEntryAdditionalInformation = "DEBUG INFORMATION" + System.Environment.NewLine + Me.DebugInformation.EvaluateScalar(Of String)()
      Return True
    End Function
    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      ' Opens a log group that the finished entry closes.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, "[@" + Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) + ".Notification.OutputtingDebugInformation.Message@]", {}, String.Empty, String.Empty)
    End Function
    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, "[@" + Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) + ".Notification.FinishedOutputtingDebugInformation.Message@]", {}, Me.CachedExecutionLogEntryAdditionalInformation, String.Empty)
    End Function
  End Class
End Namespace
