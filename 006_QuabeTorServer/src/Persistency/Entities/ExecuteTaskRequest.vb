Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

  Friend Class ExecuteTaskRequest
    Inherits Request

    <EntityProperty(EntityPropertyFeature.CascadedDeletion)>
    Friend Property Task As Task = Nothing
    <ChildEntityList>
    Friend ReadOnly Property ParameterValues As New EntityList(Of ParameterValue)

    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)
      If (Task Is Nothing) Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Task"))
    End Sub

    ''' <summary>
    ''' Always returns exactly one group keyed by the request Id, so all duties of a request are
    ''' handled as one group.
    ''' </summary>
    Friend Overrides Function GetExecutionDutyGroups() As IEnumerable(Of ExecutionDutyGroup)
      Dim lExecutionDuties As New List(Of RequestedTaskExecutionDuty)
      Dim lParallelizationDetails As Task.TaskParallelizationDetails = Nothing
      Try
        ' FromTask runs even when parallelization is off, so any failure there also ends in the
        ' failed duty below.
        lParallelizationDetails = Task.TaskParallelizationDetails.FromTask(Task, ParameterValues.ToEvaluatedParameterValues)
        ' Splits only when parallelization is enabled and there are at least two jobs; one job
        ' runs as a single duty with all parameter values.
        If (Task.EnableParallelization) AndAlso (lParallelizationDetails.JobDetails.Count > 1) Then
          For Each lDetail As Task.TaskParallelizationJobDetails In lParallelizationDetails.JobDetails
            ' CShort throws OverflowException above 32767; the catch below then turns that into
            ' the failed duty.
            lExecutionDuties.Add(New RequestedTaskExecutionDuty(Task, Me, lDetail.ParameterValues, CShort(lDetail.JobNumber)))
          Next
          Return {New ExecutionDutyGroup(Id.ToString(), lExecutionDuties.ToArray)}
        Else
          Return {New ExecutionDutyGroup(Id.ToString(),
                  {
                    New RequestedTaskExecutionDuty(Task, Me, ParameterValues.ToEvaluatedParameterValues)
                  })}
        End If
      Catch lEx As Exception
        'This code will cause that the hidden execution duty which queries the database for new tasks will execute this execution duty.
        'This execution duty will then cause that an error task report for this task will be created with a proper error description.
        Return {New ExecutionDutyGroup(Id.ToString(),
                    {
                      New RequestedTaskExecutionDuty(Task, Me, New EvaluatedParameterValue() {}, ExecutionDuty.ExecutionDutyContinuationType.Exception, lEx)
                    })}
      End Try
    End Function

  End Class

End Namespace
