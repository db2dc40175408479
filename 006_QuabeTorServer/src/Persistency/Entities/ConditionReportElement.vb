' Checks whether a report element should be rendered. Evaluate first runs the preparation actions
' of the enclosing group and then those of the element, all inside one datasource state context.
' It then tests the group's condition and the element's own condition. Each step writes to the
' current task execution log. A field filter failure in a preparation action ends evaluation early
' with False, unless the element is set to fail on it.
Imports QuabeTor.Server.Execution

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents a Report Element filtered by a condition.
  ''' </summary>
  Partial Friend Class ConditionReportElement
    Inherits ReportElement

#Region "Public Constructors"

    Public Sub New()

    End Sub

#End Region

#Region "Protected Methods"

    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)

      MyBase.CollectValidationMessages(pResult)

      If Condition Is Nothing Then
        pResult.AddValidationMessage(CreateMustHaveConditionValidationMessage())
      End If

    End Sub

    Protected Function CreateMustHaveConditionValidationMessage() As Validation.EntityValidationMessage

      Return New Validation.EntityValidationMessage(Me, New Localization.LocalizableString("[@Core.Entity.ConditionReportElement.ValidationMessage.MustHaveCondition@]"))

    End Function

    ''' <summary>
    ''' Returns True only when every preparation action ran and both conditions hold. For example, a
    ''' group with actions A and B and an element with action C runs A, B, C in that order before
    ''' any condition is tested.
    ''' </summary>
    Friend Function Evaluate(pGroup As ReportElementGroup) As Boolean

      Dim lContext As TaskExecutionContext = TaskExecutionContext.Current
      Dim lPreparationActions As New List(Of Action)()

      lContext.Log.AppendEntry(CreateProcessingReportElementExecutionLogEntry(), False)

      If pGroup IsNot Nothing Then
        lPreparationActions.AddRange(pGroup.PreparationActions)
      End If
      lPreparationActions.AddRange(PreparationActions)

      Using lStateContext = lContext.CreateDatasourceStateContext()
        For Each lPreparationAction In lPreparationActions

          Try
            Try
              If FeatureFlags.FeatureFlagService.Instance.EnhancedTaskExecutionLogging Then
                Logging.EnhancedTaskExecutionLogger.Instance.RunActionWithEnhancedLogging(lPreparationAction, "ConditionReportElement")
              Else
                lPreparationAction.Execute()
              End If
              ' Each action is counted under its type name, with "None" on success or with the
              ' exception's type name on failure; the exception is then rethrown to the outer
              ' handlers.
              Services.Metrics.Monitoring.Instance.IncrementActionTotal(lPreparationAction.TypeName, "None")
            Catch ex As Exception
              Services.Metrics.Monitoring.Instance.IncrementActionTotal(lPreparationAction.TypeName, ex.GetType().Name)
              Throw
            End Try

          Catch ex As System.Threading.ThreadAbortException
            Throw
          Catch ex As FilterDatasourceFieldAction.CouldNotSetDatasourceFieldFilterException
            ' Unless FailOnFilterException is True, a field that cannot be filtered skips the
            ' remaining actions and both condition checks. The Using block still disposes the
            ' state context on this early return.
            If FailOnFilterException <> True Then
              lContext.Log.AppendEntry(CreateFinishedProcessingReportElementExecutionLogEntry(), False)
              Return False
            Else
              Throw
            End If
          End Try
        Next

        ' The group's condition is tested first and short-circuits the element's own. A failed
        ' condition logs a warning in place of the finished entry.
        If ((pGroup IsNot Nothing) AndAlso (pGroup.EvaluateCondition() <> True)) OrElse (EvaluateCondition() <> True) Then

          lContext.Log.AppendEntry(CreateConditionNotFulfilledExecutionLogEntry(), False)

          Return False

        End If

      End Using

      lContext.Log.AppendEntry(CreateFinishedProcessingReportElementExecutionLogEntry(), False)

      Return True

    End Function

    Protected Function CreateConditionNotFulfilledExecutionLogEntry() As ExecutionLogEntry

      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.KeepCurrent, Data.Notification.NotificationType.Warning, $"[@{Localization.LocalizationSupporter.GetEntityTypeRootNamespace(GetType(ConditionReportElement))}.Notification.ConditionNotFulfilled.Message@]", {}, String.Empty, String.Empty)

    End Function

#End Region

  End Class
End Namespace
