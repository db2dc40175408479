' Runs its child actions once for each value in a list. The values come either from a datasource
' field, read through that datasource's connector, or from evaluating an expression, and they are
' sorted before the loop starts. Each value is bound to ValueName inside a fresh datasource state
' context and cycle value context. If AutomaticallyFilterToCycleValue is set, a filter action
' narrows the datasource field to that value before the children run. Every execution is counted
' in Monitoring. A child's exception is then rethrown, skipped, used to move to the next value, or
' used to cancel the cycle, depending on ExceptionBehavior. Each step is logged as indented groups
' in the execution log.
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.FeatureFlags
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Services.Metrics

Namespace Persistency.Entities

  ''' <summary>
  ''' Represents the cycle action.
  ''' </summary>
  <Action(ActionHierarchyType.FullActionHierarchy)>
  Friend Class CycleAction
    Inherits ContainerAction

#Region " Base Classes / Implemented Interfaces "

#Region " Nested Types "

#Region " CycleActionSource "

    ''' <summary>
    ''' Chooses where the cycle values come from. DatasourceField uses the DatasourceField and
    ''' Selector properties; Expression uses Values. The caption and start log entry throw for any
    ''' other value.
    ''' </summary>
    Friend Enum CycleActionSource As Byte
      DatasourceField = 0
      Expression = 1
    End Enum

#End Region

#Region " CycleActionExceptionBehavior "

    ''' <summary>
    ''' Chosen in the catch block of ExecuteAction for exceptions from child actions.
    ''' ThreadAbortException and StopTaskExecutionException always propagate, whatever is chosen
    ''' here.
    ''' </summary>
    Friend Enum CycleActionExceptionBehavior As Byte
      DoNotHandle = 0
      CancelCycle = 1
      ContinueWithNextAction = 2
      ContinueWithNextCycleValue = 3
    End Enum

#End Region

#End Region

#Region " Properties "

    ''' <summary>
    ''' Decides which of DatasourceField or Values validation requires and ExecuteAction reads.
    ''' </summary>
    <EntityProperty()>
    Friend Property Source As CycleActionSource = CycleActionSource.DatasourceField

    ''' <summary>
    ''' Validation requires this only when Source is DatasourceField. The automatic filter hands
    ''' this field to the filter action whatever Source is.
    ''' </summary>
    <EntityProperty()>
    Friend Property DatasourceField As DatasourceFieldReference = Nothing

    ''' <summary>
    ''' Passed to the connector's GetFieldValues to pick which field values become cycle values;
    ''' used only with the DatasourceField source.
    ''' </summary>
    <EntityProperty()>
    Friend Property Selector As DatasourceFieldValueSelector = DatasourceFieldValueSelector.All

    ''' <summary>
    ''' Evaluated with an empty parameter array, and the result is converted to an ObjectList of
    ''' cycle values.
    ''' </summary>
    <EntityProperty()>
    Friend Property Values As Expression = Nothing

    ''' <summary>
    ''' Applied to the whole value list once, before iteration starts.
    ''' </summary>
    <EntityProperty()>
    Friend Property SortOrder As SortOrder = SortOrder.None

    ''' <summary>
    ''' When True, a FilterDatasourceFieldAction for the current value runs before the child actions
    ''' of each iteration.
    ''' </summary>
    <EntityProperty()>
    Friend Property AutomaticallyFilterToCycleValue As Boolean = False

    ''' <summary>
    ''' Name under which the current value is published through the cycle value context; validation
    ''' requires it to be non-empty.
    ''' </summary>
    <EntityProperty()>
    Friend Property ValueName As String = String.Empty

    ''' <summary>
    ''' The default DoNotHandle lets any child exception escape the cycle.
    ''' </summary>
    <EntityProperty()>
    Friend Property ExceptionBehavior As CycleActionExceptionBehavior = CycleActionExceptionBehavior.DoNotHandle

#End Region

#Region " Overridden Methods "

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Collects validation messages.
    ''' </summary>
    '''
    ''' <param name="pResult">   The validation result to add validation messages to. </param>
    ''' -------------------------------------------------------------------------------------------------
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)

      ' The base validation runs first, so its messages come before the ones added here.
      MyBase.CollectValidationMessages(pResult)

      ' Only the property that the chosen source reads is required; the other may stay Nothing.
      Select Case Me.Source
        Case CycleAction.CycleActionSource.DatasourceField
          If Me.DatasourceField Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("DatasourceField"))
        Case CycleAction.CycleActionSource.Expression
          If Me.Values Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Values"))
      End Select

      ' Required for every source, because each iteration binds the value under this name.
      If Me.ValueName = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("ValueName"))

    End Sub

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Gets the formatted action caption.
    ''' </summary>
    '''
    ''' <exception cref="System.Exception">   Thrown when a value is not within the expected range. </exception>
    '''
    ''' <returns>   The formatted action caption. </returns>
    ''' -------------------------------------------------------------------------------------------------
    Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString

      Select Case Me.Source
        Case CycleActionSource.DatasourceField
          ' Dereferences DatasourceField and its Datasource. Validation guarantees the field is
          ' set for this source. The datasource name comes before the field name here, the reverse
          ' of the start log entry.
          Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action.DatasourceField"), New LocalizableString() {Me.DatasourceField.Datasource.Name, Me.DatasourceField.FieldName})
        Case CycleActionSource.Expression
          Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action.Expression"), New LocalizableString() {})
        Case Else
          Throw New Exception($"The cycle action source '{Me.Source.ToString()}' is not supported.")
      End Select

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Gets the formatted action closing caption.
    ''' </summary>
    '''
    ''' <returns>   The formatted action closing caption. </returns>
    ''' -------------------------------------------------------------------------------------------------
    Friend Overrides Function GetFormattedActionClosingCaption() As Localization.LocalizableString

      ' Closing caption with no parameters, whatever the source.
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action.Closing"), New LocalizableString() {})

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Executes the action.
    ''' </summary>
    '''
    ''' <returns>
    '''   A Boolean value indicating whether execution of the task should continue.
    ''' </returns>
    ''' -------------------------------------------------------------------------------------------------
    Friend Overrides Function ExecuteAction() As Boolean

      Dim cycleValues As ObjectList = Nothing
      Dim executionContext As TaskExecutionContext = TaskExecutionContext.Current
      ' Captured before any per-value entries are appended; CancelCycle places its warning at this
      ' entry's indent.
      Dim parentLogEntry As ExecutionLogEntry = executionContext.Log.GetEntries().Last
      ' Updated on each value to that value's ProcessingCycleValue entry; the other two exception
      ' behaviours indent relative to it.
      Dim lastLogEntry As ExecutionLogEntry = Nothing

      ' Reset for each value. When set, the value's closing log entry is suppressed.
      Dim anyExceptionOccurred As Boolean = False

      Select Case Me.Source
        Case CycleActionSource.DatasourceField
          ' Values are fetched through the connector of the field's own datasource, using
          ' Selector.
          cycleValues = executionContext.GetDatasourceConnector(Me.DatasourceField.Datasource).GetFieldValues(Me.DatasourceField.FieldName, Me.Selector)
        Case CycleActionSource.Expression
          ' The expression takes no parameters, so an empty parameter array is passed.
          cycleValues = Me.Values.Evaluate(New Expression.ExpressionParameterValue() {}).ToObjectList()
      End Select

      ' Sorting happens once, so values are processed in SortOrder sequence. With None the order
      ' is left to Order.
      cycleValues.Order(Me.SortOrder)

      ' With an empty list, the body never runs and the method returns True.
      For Each value As Object In cycleValues

        ' The datasource state context is outermost, so it is disposed after the cycle value
        ' context. Any filter applied below stays inside that state context for the current value
        ' only.
        Using executionContext.CreateDatasourceStateContext()

          Using executionContext.CreateCycleValueContext(Me.ValueName, value)

            ' Opens a log group for this value; CreateFinishedProcessingCycleValueLogEntry closes
            ' it.
            executionContext.Log.AppendEntry(Me.CreateProcessingCycleValueLogEntry(value), False)
            lastLogEntry = executionContext.Log.GetEntries().Last

            If Me.AutomaticallyFilterToCycleValue Then

              ' The filter keeps exactly the one constant value. It is not inverted, does not use
              ' match filtering, and keeps the filter even for an empty list.
              Dim filterAction As New FilterDatasourceFieldAction()

              With filterAction
                .DatasourceField = Me.DatasourceField
                .Values.Add(Expression.FromConstant(value))
                .InvertFilter = False
                .PerformMatchFilter = False
                .RemoveFilterIfListIsEmpty = False

                ' This try only records the metric and rethrows, so a filter failure ignores
                ' ExceptionBehavior and leaves ExecuteAction.
                Try
                  ' The feature flag decides between running through the enhanced logger and
                  ' calling Execute directly. The "_Filter" suffix tells the filter run apart from
                  ' child runs in that logger.
                  If FeatureFlagService.Instance.EnhancedTaskExecutionLogging Then
                    EnhancedTaskExecutionLogger.Instance.RunActionWithEnhancedLogging(filterAction, $"{NameOf(CycleAction)}_Filter")
                  Else
                    .Execute()
                  End If
                  ' Metrics are keyed by action type name plus "None" on success, or the
                  ' exception's type name on failure.
                  Monitoring.Instance.IncrementActionTotal(filterAction.TypeName, "None")
                Catch ex As Exception
                  Monitoring.Instance.IncrementActionTotal(filterAction.TypeName, ex.GetType().Name)
                  Throw
                End Try
              End With

            End If

            ' Cleared per value so that an exception on an earlier value does not hide this
            ' value's closing entry.
            anyExceptionOccurred = False

            ' Child actions run in their stored order for every value.
            For Each childAction As Action In Me.Actions

              ' The inner try counts every failure in Monitoring, including thread aborts and stop
              ' requests, before the outer catches decide what happens next.
              Try

                Try
                  If FeatureFlagService.Instance.EnhancedTaskExecutionLogging Then
                    EnhancedTaskExecutionLogger.Instance.RunActionWithEnhancedLogging(childAction, NameOf(CycleAction))
                  Else
                    childAction.Execute()
                  End If
                  Monitoring.Instance.IncrementActionTotal(childAction.TypeName, "None")
                Catch ex As Exception
                  Monitoring.Instance.IncrementActionTotal(childAction.TypeName, ex.GetType().Name)
                  Throw
                End Try

              Catch ex As System.Threading.ThreadAbortException
                ' A thread abort is always propagated, never handled by ExceptionBehavior.
                Throw
              Catch ex As StopTaskExecutionException
                ' A stop request for the task is always propagated, so the cycle cannot swallow
                ' it.
                Throw
              Catch ex As Exception

                ' Set before the behaviour is applied, so the value's closing entry is omitted
                ' under every handled behaviour.
                anyExceptionOccurred = True

                Select Case Me.ExceptionBehavior

                  Case CycleActionExceptionBehavior.DoNotHandle
                    ' The Using blocks dispose both contexts as the exception leaves.
                    Throw
                  Case CycleActionExceptionBehavior.ContinueWithNextCycleValue
                    ' The warning is logged at the indent of the current value's entry. Exit For
                    ' leaves only the child loop, so the outer loop moves on to the next value.
                    executionContext.Log.AppendEntry(Me.CreateContinuingWithNextCycleValueDueToExceptionLogEntry(executionContext.Log.CalculateIndent(lastLogEntry), ex), False)
                    Exit For
                  Case CycleActionExceptionBehavior.ContinueWithNextAction
                    ' The warning sits one level deeper than the value's entry; for example, an
                    ' entry at indent 2 gives a warning at 3. The loop then runs the next child.
                    ' The flag stays set, so this value gets no closing entry even if later
                    ' children succeed.
                    executionContext.Log.AppendEntry(Me.CreateContinuingWithNextCycleActionDueToExceptionLogEntry(CShort(executionContext.Log.CalculateIndent(lastLogEntry) + 1), ex), False)
                  Case CycleActionExceptionBehavior.CancelCycle
                    ' The warning uses the parent entry's indent. Returning False tells the caller
                    ' that task execution should not continue; both contexts are disposed on
                    ' return.
                    executionContext.Log.AppendEntry(Me.CreateCycleCancelledDueToExceptionLogEntry(executionContext.Log.CalculateIndent(parentLogEntry), ex), False)
                    Return False

                End Select

              End Try

            Next

            ' Closes the value's log group only when every child finished without an exception.
            If Not anyExceptionOccurred Then executionContext.Log.AppendEntry(Me.CreateFinishedProcessingCycleValueLogEntry(), False)

          End Using

        End Using

      Next

      ' Reached after all values are processed, including an empty list.
      Return True

    End Function

#End Region

#Region " Auxiliary Methods "

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Creates a start execution log entry.
    ''' </summary>
    '''
    ''' <exception cref="Exception">   Thrown when an exception error condition occurs. </exception>
    '''
    ''' <returns>   The start execution log entry. </returns>
    ''' -------------------------------------------------------------------------------------------------
    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry

      Select Case Me.Source
        Case CycleActionSource.DatasourceField
          ' The message receives the field name first and the datasource name second.
          Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information,
                                       $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.CycleOverFieldInDatasource.Message@]",
                                       New LocalizableString() {Me.DatasourceField.FieldName, Me.DatasourceField.Datasource.Name}, String.Empty, String.Empty)
        Case CycleActionSource.Expression
          Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.CycleOverValues.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
        Case Else
          ' Any source outside the two enum cases cannot be logged and raises an exception.
          Throw New Exception($"The cycle action source '{Me.Source.ToString()}' is not supported.")
      End Select

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Creates a finished execution log entry.
    ''' </summary>
    '''
    ''' <returns>   The finished execution log entry. </returns>
    ''' -------------------------------------------------------------------------------------------------
    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry

      ' CloseGroup ends the group opened by the start entry.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.FinishedCycle.Message@]", New LocalizableString() {}, String.Empty, String.Empty)

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Creates processing cycle value log entry.
    ''' </summary>
    '''
    ''' <param name="pValue">   The value. </param>
    '''
    ''' <returns>   A new execution log entry. </returns>
    ''' -------------------------------------------------------------------------------------------------
    Private Function CreateProcessingCycleValueLogEntry(pValue As Object) As ExecutionLogEntry

      ' The value appears in the message through its ToString text.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.ProcessingCycleValue.Message@]", New LocalizableString() {pValue.ToString()}, String.Empty, String.Empty)

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Creates a finished processing cycle value log entry.
    ''' </summary>
    '''
    ''' <returns>   The finished processing cycle value log entry. </returns>
    ''' -------------------------------------------------------------------------------------------------
    Private Function CreateFinishedProcessingCycleValueLogEntry() As ExecutionLogEntry

      ' CloseGroup ends the per-value group opened by CreateProcessingCycleValueLogEntry.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.FinishedProcessingCycleValue.Message@]", New LocalizableString() {}, String.Empty, String.Empty)

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Creates continuing with next cycle value due to exception log entry.
    ''' </summary>
    '''
    ''' <param name="pIndent">    The indent. </param>
    ''' <param name="pException"> The exception. </param>
    '''
    ''' <returns>
    '''   A new continuing with next cycle value due to exception log entry.
    ''' </returns>
    ''' -------------------------------------------------------------------------------------------------
    Private Function CreateContinuingWithNextCycleValueDueToExceptionLogEntry(pIndent As Short, pException As Exception) As ExecutionLogEntry

      ' KeepCurrent with an explicit indent places the warning where the caller computed. The
      ' exception's message and stack trace go into the entry's detail fields.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.KeepCurrent, pIndent, Data.Notification.NotificationType.Warning, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.ContinuingWithNextCycleValueDueToException.Message@]", New LocalizableString() {}, pException.Message, NotificationSupporter.GetStackTrace(pException))

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Creates processing continuing with next cycle action due to exception log entry.
    ''' </summary>
    '''
    ''' <param name="pIndent">    The indent. </param>
    ''' <param name="pException"> The exception. </param>
    '''
    ''' <returns>
    '''   A new continuing with next cycle action due to exception log entry.
    ''' </returns>
    ''' -------------------------------------------------------------------------------------------------
    Private Function CreateContinuingWithNextCycleActionDueToExceptionLogEntry(pIndent As Short, pException As Exception) As ExecutionLogEntry

      ' Same shape as the next-value warning; the caller passes an indent one level below the
      ' value's entry.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.KeepCurrent, pIndent, Data.Notification.NotificationType.Warning, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.ContinuingWithNextCycleActionDueToException.Message@]", New LocalizableString() {}, pException.Message, NotificationSupporter.GetStackTrace(pException))

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Creates cycle cancelled due to exception log entry.
    ''' </summary>
    '''
    ''' <param name="pIndent">    The indent. </param>
    ''' <param name="pException"> The exception. </param>
    '''
    ''' <returns>   A new cycle cancelled due to exception log entry. </returns>
    ''' -------------------------------------------------------------------------------------------------
    Private Function CreateCycleCancelledDueToExceptionLogEntry(pIndent As Short, pException As Exception) As ExecutionLogEntry

      ' The caller passes the parent entry's indent, so this warning lines up outside the
      ' per-value groups.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.KeepCurrent, pIndent, Data.Notification.NotificationType.Warning, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.CycleCancelledDueToException.Message@]", New LocalizableString() {}, pException.Message, NotificationSupporter.GetStackTrace(pException))

    End Function

#End Region

#End Region

  End Class

End Namespace
