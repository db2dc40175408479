' Runs child actions in order when an optional condition holds, and lets the group decide what
' happens when a child throws. The feature flag chooses, for each child, between enhanced logging
' and a plain Execute. A monitoring counter records "None" or the exception's type name. Thread
' aborts and StopTaskExecutionException always propagate. Other exceptions are rethrown, logged
' and skipped, or logged before the group stops with False. Warning indents are measured from the
' log entry that was last before any child ran.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Data.Notification
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.FeatureFlags
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Services.Metrics

Namespace Persistency.Entities

  <Action(ActionHierarchyType.FullActionHierarchy)>
  Friend Class GroupAction
    Inherits ContainerAction

    <EntityProperty()>
    Friend Property Name As String = String.Empty

    <EntityProperty()>
    Friend Property Condition As Expression = Nothing

    <EntityProperty()>
    Friend Property ExceptionBehavior As GroupActionExceptionBehavior = GroupActionExceptionBehavior.DoNotHandle

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      If Me.Name = String.Empty Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.Name)))
      End If

    End Sub

    Friend Overrides Function GetFormattedActionCaption() As LocalizableString
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType, "Action"), Me.Name)
    End Function

    Friend Overrides Function GetFormattedActionClosingCaption() As LocalizableString
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType, "Action.Closing"))
    End Function

    Friend Overrides Function ExecuteAction() As Boolean

      Dim lTaskExecutionContext = TaskExecutionContext.Current
      ' This entry is captured before any child appends to the log, so it stays a fixed anchor for
      ' the indents computed in the exception handlers.
      Dim lLastExecutionLogEntry = lTaskExecutionContext.Log.GetEntries.Last

      ' An unmet condition logs a warning and returns False without running any child.
      If Me.EvaluateCondition = False Then
        lTaskExecutionContext.Log.AppendEntry(Me.CreateGroupSkippedDueToUnfulfilledConditionLogEntry, False) '120628
        Return False
      End If

      For Each lAction In Me.Actions

        Try
          Try
            ' The flag is read again for each child, so a change during the loop affects only the
            ' children that follow.
            If FeatureFlagService.Instance.EnhancedTaskExecutionLogging Then
              EnhancedTaskExecutionLogger.Instance.RunActionWithEnhancedLogging(lAction, NameOf(GroupAction))
            Else
              lAction.Execute()
            End If
            ' This line is reached only when the child returned normally, so the counter records
            ' "None" only for successes.
            Monitoring.Instance.IncrementActionTotal(lAction.TypeName, "None")
          Catch ex As Exception
            ' The inner catch also sees thread aborts and stop requests, so these are counted too
            ' before being rethrown to the outer handlers.
            Monitoring.Instance.IncrementActionTotal(lAction.TypeName, ex.GetType().Name) ' Record exception
            Throw
          End Try
        Catch ex As System.Threading.ThreadAbortException
          Throw
        Catch ex As StopTaskExecutionException
          Throw
        Catch ex As Exception
          Select Case Me.ExceptionBehavior
            Case GroupActionExceptionBehavior.DoNotHandle
              Throw
            Case GroupActionExceptionBehavior.ContinueWithNextAction
              ' Indent is the anchor's indent plus one. For example, an anchor at indent 2 puts
              ' the warning at 3, level with the group's children. Continue For then moves on to
              ' the next child.
              lTaskExecutionContext.Log.AppendEntry(Me.CreateContinuingWithNextGroupActionDueToExceptionLogEntry(CShort(lTaskExecutionContext.Log.CalculateIndent(lLastExecutionLogEntry) + 1), ex), False)
              Continue For
            Case GroupActionExceptionBehavior.CancelGroup
              ' The warning sits at the anchor's own indent, and returning False skips all
              ' remaining children.
              lTaskExecutionContext.Log.AppendEntry(Me.CreateGroupCancelledDueToExceptionLogEntry(lTaskExecutionContext.Log.CalculateIndent(lLastExecutionLogEntry), ex), False)
              Return False
          End Select
        End Try

      Next

      ' True means every child either completed or had its exception swallowed by
      ' ContinueWithNextAction.
      Return True

    End Function

    Friend Function EvaluateCondition() As Boolean

      ' A group without a condition always runs.
      If Me.Condition Is Nothing Then Return True
      Return TaskExecutionContext.Current.EvaluateCondition(Me.Condition)

    End Function

    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.ExecutingGroup.Message@]", New LocalizableString() {Me.Name}, String.Empty, String.Empty)
    End Function

    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.FinishedExecutingGroup.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
    End Function

    Private Function CreateGroupSkippedDueToUnfulfilledConditionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.KeepCurrent, NotificationType.Warning, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.SkippedGroupDueToUnfulfilledCondition.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
    End Function

    Private Function CreateContinuingWithNextGroupActionDueToExceptionLogEntry(pIndent As Short, pException As Exception) As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.KeepCurrent, pIndent, NotificationType.Warning, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.ContinuingWithNextGroupActionDueToException.Message@]", New LocalizableString() {}, pException.Message, NotificationSupporter.GetStackTrace(pException))
    End Function

    Private Function CreateGroupCancelledDueToExceptionLogEntry(pIndent As Short, pException As Exception) As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.KeepCurrent, pIndent, NotificationType.Warning, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.GroupCancelledDueToException.Message@]", New LocalizableString() {}, pException.Message, NotificationSupporter.GetStackTrace(pException))
    End Function

    ''' <summary>
    ''' Each member has an explicit number, so the values do not depend on declaration order.
    ''' </summary>
    Friend Enum GroupActionExceptionBehavior As Byte
      DoNotHandle = 0
      CancelGroup = 1
      ContinueWithNextAction = 2
    End Enum


  End Class

End Namespace
