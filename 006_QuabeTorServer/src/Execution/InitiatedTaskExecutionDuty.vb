Imports QuabeTor.Server.Persistency.Entities

Namespace Execution

	''' <summary>
	''' The execution of a task that another task started (ExecuteTaskAction); it has no owner.
	''' </summary>
	Friend Class InitiatedTaskExecutionDuty : Inherits ExecutionDuty

#Region "properties"
		Friend Overrides ReadOnly Property UsesAdditionalExecutor As Boolean = True
		Friend Overrides ReadOnly Property JobNumber As Short = Short.MinValue
#End Region

		Friend Sub New(pTask As Task, pParameterValues As IEnumerable(Of EvaluatedParameterValue), pContinuationType As ExecutionDutyContinuationType, pException As Exception)
			Me.New(pTask, pParameterValues, Short.MinValue, pContinuationType, pException)
		End Sub

		Friend Sub New(pTask As Task, pParameterValues As IEnumerable(Of EvaluatedParameterValue), pJobNumber As Short, pContinuationType As ExecutionDutyContinuationType, pException As Exception)
			MyBase.New(pTask, pParameterValues, DateTime.UtcNow, pContinuationType, pException)
			Me.JobNumber = pJobNumber
		End Sub

		Friend Overrides Function GetOwner() As User
			Return Nothing
		End Function

		Friend Overrides Function GetAssociatedUser() As User
			Return Nothing
		End Function

	End Class
End Namespace
