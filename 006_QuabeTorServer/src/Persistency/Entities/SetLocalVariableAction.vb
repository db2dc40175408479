' Defines a task action that evaluates an expression and stores the result under a name in the
' current task execution context. Validation requires both a name and an expression. The caption
' and the start log entry carry the name. The start and finish entries open and close a log group
' around the action's execution.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
  <Action(ActionHierarchyType.FullActionHierarchy)>
  Friend Class SetLocalVariableAction
    Inherits Action

    <EntityProperty()>
    Friend Property Name As String = String.Empty

    <EntityProperty()>
    Friend Property Value As Expression = Nothing

    Protected Overrides Sub CollectValidationMessages(ByVal pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)
      ' The two checks run independently, so an action missing both a name and a value yields two
      ' messages.
      If Me.Name = String.Empty Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("Name"))
      If Me.Value Is Nothing Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("Value"))
    End Sub

    Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
      Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), Me.Name)
    End Function

    Friend Overrides Function ExecuteAction() As Boolean
      ' Value is evaluated each time the action executes, and the result is stored under Name in
      ' the context that is current at that moment. The return value is always True, so a failed
      ' evaluation can only surface as an exception.
      TaskExecutionContext.Current.SetLocalVariable(Me.Name, Me.Value.Evaluate())
      Return True
    End Function

    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      ' OpenGroup here and CloseGroup in the finish entry bracket whatever is logged in between;
      ' the start message takes the variable name as its only argument.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup,
                                   Data.Notification.NotificationType.Information,
                                   "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.SettingLocalVariable.Message@]",
                                   New Localization.LocalizableString() {Me.Name},
                                   String.Empty,
                                   String.Empty)
    End Function

    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      ' The finish message takes no arguments, so the name appears only in the opening entry.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup,
                                   Data.Notification.NotificationType.Information,
                                   "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedSettingLocalVariable.Message@]",
                                   New Localization.LocalizableString() {},
                                   String.Empty,
                                   String.Empty)
    End Function

  End Class

End Namespace
