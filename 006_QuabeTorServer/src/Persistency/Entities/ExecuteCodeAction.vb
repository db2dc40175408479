' A persisted action that evaluates a stored code expression when executed. Validation rejects an
' empty Code. ExecuteAction wraps the code text so a statement block can run as one expression,
' evaluates it and reports success. The start and finish log entries open and close an indented
' group around the run, and the closing entry records the executed code.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
<Execution.Action(Execution.ActionHierarchyType.FullActionHierarchy, Execution.ActionHierarchyType.PreparationActionHierarchy)>
Friend Class ExecuteCodeAction
    Inherits Action

    <EntityProperty()>
    Friend Property Code As Expression = Nothing

    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
        MyBase.CollectValidationMessages(pResult)
        ' Code is the only property checked here, on top of whatever the base class collects.
        If Me.Code Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Code"))
    End Sub

    Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
        Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"))
    End Function

    Friend Overrides Function ExecuteAction() As Boolean
        ' The code body goes inside a lambda returning Object and ending in Return Nothing, then
        ' is invoked at once, so a block of statements becomes one evaluable expression. For code
        ' x = 1 this yields (Function() As Object, x = 1, Return Nothing, End Function).Invoke(),
        ' each part on its own line.
        Dim vExpression = Expression.FromCode("(Function() As Object" & Environment.NewLine & Me.Code.ToCode() & Environment.NewLine & "Return Nothing" & Environment.NewLine & "End Function).Invoke()")
        vExpression.Evaluate()

        ' Returns True whenever evaluation returns, and the evaluated value is ignored.
        Return True
    End Function

    Protected Overrides Function CreateStartExecutionLogEntry() As Execution.ExecutionLogEntry
        ' Opens an indented group in the execution log. The message key is built from the entity
        ' type's root namespace.
        Return New Execution.ExecutionLogEntry(Server.Execution.ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup,
                                             Server.Data.Notification.NotificationType.Information,
                                             "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.ExecutingCode.Message@]",
                                             New Localization.LocalizableString() {},
                                             String.Empty,
                                             String.Empty)
    End Function

    Protected Overrides Function CreateFinishedExecutionLogEntry() As Execution.ExecutionLogEntry
        ' Closes the group opened at the start and attaches the code text, prefixed with EXECUTED
        ' CODE:, for later inspection.
        Return New Execution.ExecutionLogEntry(Server.Execution.ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup,
                                             Server.Data.Notification.NotificationType.Information,
                                             "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedExecutingCode.Message@]",
                                             New Localization.LocalizableString() {},
                                             "EXECUTED CODE:" & Environment.NewLine & Me.Code.ToCode(),
                                             String.Empty)
    End Function

End Class
End Namespace
