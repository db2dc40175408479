' Abstract workspace entity that ties a named subscription to a user and an execution plan, and
' turns the plan's schedule into execution duties. Validation requires a name, a user and a plan.
' GetExecutionDutyGroups asks the plan for its next planned time and any skipped times. It emits a
' skipped duty for each skipped time. If the next time is due, it emits an execute duty built with
' the subclass's CreateTask, or an exception duty when building it throws. All duties of one call
' share a group id made from the subscription and plan ids.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities

  Friend MustInherit Class Subscription
    Inherits WorkspaceEntity
    Implements IHaveAName

    <EntityProperty(EntityPropertyFeature.Indexed)>
    Friend Property Name As String = String.Empty Implements IHaveAName.Name

    <EntityProperty(EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion)>
    Friend Property User() As User = Nothing

    <EntityProperty()>
    Friend Property ExecutionPlan As ExecutionPlan = Nothing

    <EntityProperty(EntityPropertyFeature.InsertedOnly)>
    Friend Property LastExecutionDateTimeUtc As NeutralDateTime = DateTime.MaxValue

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      If Me.Name = String.Empty Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.Name)))
      End If

      If Me.User Is Nothing Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.User)))
      End If

      If Me.ExecutionPlan Is Nothing Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.ExecutionPlan)))
      End If

    End Sub

    Protected MustOverride Function CreateTask() As Task

    Friend Function GetExecutionDutyGroups() As IEnumerable(Of ExecutionDutyGroup)

      Dim lExecutionPlanGroupId = String.Empty ' musí zahrnout i předávaný subscription, zajistí jedoznačnost
      Dim lExecutionDutyGroups = New List(Of ExecutionDutyGroup)
      Dim lNextPlannedExecutionDateTime As DateTime = DateTime.MaxValue 'kvůli catch

      ' An inactive plan yields an empty list, so not even skipped duties are reported.
      If Me.ExecutionPlan.IsActive = False Then Return lExecutionDutyGroups

      ' For example, subscription id 5 and plan id 9 give "5☼9".
      lExecutionPlanGroupId = Me.Id.ToString & "☼" & Me.ExecutionPlan.Id.ToString

      'naplánované
      Dim lPlannedExecutionCalculationResult = Me.ExecutionPlan.GetNextPlannedExecutionDateTimeUtc
      lNextPlannedExecutionDateTime = lPlannedExecutionCalculationResult.PlannedExecutionDateTime

      For Each lSkippedPlannedExecutionDateTime In lPlannedExecutionCalculationResult.SkippedExecutionDateTimes
        ' Skipped duties get a plain Task.Create(Workspace), so the subclass's CreateTask is never
        ' called for skipped times.
        lExecutionDutyGroups.Add(New ExecutionDutyGroup(lExecutionPlanGroupId, New ScheduledSubscriptionExecutionDuty(Me, Me.ExecutionPlan, Task.Create(Me.Workspace), lSkippedPlannedExecutionDateTime, ExecutionDuty.ExecutionDutyContinuationType.Skipped, Nothing)))
      Next

      ' MaxValue means the plan has no next time. For example, a time of 10:00 UTC checked at
      ' 10:05 yields an execute duty, while 10:10 yields nothing yet.
      If lNextPlannedExecutionDateTime <> DateTime.MaxValue AndAlso lNextPlannedExecutionDateTime <= DateTime.UtcNow Then
        Try
          lExecutionDutyGroups.Add(New ExecutionDutyGroup(lExecutionPlanGroupId, New ScheduledSubscriptionExecutionDuty(Me, Me.ExecutionPlan, Me.CreateTask, lNextPlannedExecutionDateTime, ExecutionDuty.ExecutionDutyContinuationType.Execute, Nothing)))
        Catch ex As Exception
          ' An exception thrown while building the task is stored in an Exception duty that
          ' carries a plain placeholder task, so it does not propagate out of this method.
          lExecutionDutyGroups.Add(New ExecutionDutyGroup(lExecutionPlanGroupId, New ScheduledSubscriptionExecutionDuty(Me, Me.ExecutionPlan, Task.Create(Me.Workspace), lNextPlannedExecutionDateTime, ExecutionDuty.ExecutionDutyContinuationType.Exception, ex)))
        End Try
      End If

      Return lExecutionDutyGroups

    End Function

    ''' <summary>
    ''' Vrací datum a čas další naplánované, zahájení provedení této úlohy v UTC.
    ''' </summary>
    Friend Function GetNextPlannedExecutionDateTimeUtc() As DateTime

      ' The MaxValue seed keeps the list from ever being empty for Min, so the result is the
      ' plan's next time, or MaxValue when the plan reports none. Unlike GetExecutionDutyGroups,
      ' this method does not check IsActive.
      Dim lResults = New List(Of DateTime) From {DateTime.MaxValue} 'ochrana při prázdném kalendáři

      lResults.Add(Me.ExecutionPlan.GetNextPlannedExecutionDateTimeUtc.PlannedExecutionDateTime)

      Return lResults.Min

    End Function

  End Class

End Namespace
