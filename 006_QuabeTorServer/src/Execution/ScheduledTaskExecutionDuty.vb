Imports QuabeTor.Server.Persistency.Entities

Namespace Execution
	''' <summary>
	''' Represents the execution of a single job of an <see cref="ExecutionPlan"/>.
	''' </summary>
	Friend Class ScheduledTaskExecutionDuty : Inherits ExecutionDuty

#Region "properties"
		''' <summary>
		''' Scheduled duties set this False, while preview duties set it True.
		''' </summary>
		Friend Overrides ReadOnly Property UsesAdditionalExecutor As Boolean = False
		''' <summary>
		''' Stays Short.MinValue when the duty is created through the shorter constructor.
		''' </summary>
		Friend Overrides ReadOnly Property JobNumber As Short = Short.MinValue
		Friend ReadOnly Property ExecutionPlan As ExecutionPlan = Nothing
#End Region

		''' <summary>
		''' Creates a new <see cref="ExecutionDuty"/> instance.
		''' </summary>
		''' <param name="pTask">The <see cref="Task"/> to be executed</param>
		''' <param name="pExecutionPlan">The <seealso cref="ExecutionPlan"/> which triggered the task execution</param>
		''' <param name="pPlannedExecutionDateTimeUtc">The point in time in UTC, when the task execution was initially planned</param>
		''' <param name="pContinuationType">The type of task continuation after presence of an abortion condition</param>
		''' <param name="pException">An <see cref="Exception"/> object, which holds the reason for task abortion</param>
		Friend Sub New(pTask As Task, pExecutionPlan As ExecutionPlan, pPlannedExecutionDateTimeUtc As DateTime, pContinuationType As ExecutionDutyContinuationType, Optional pException As Exception = Nothing)
			' Delegates with the task's evaluated default parameter values. It uses Short.MinValue
			' as the job number, which is the same value the property has by default.
			Me.New(pTask, pExecutionPlan, pTask.EvaluateParameterDefaultValues(), Short.MinValue, pPlannedExecutionDateTimeUtc, pContinuationType, pException)
		End Sub

		''' <summary>
		''' Creates a new <see cref="ExecutionDuty"/> instance.
		''' </summary>
		''' <param name="pTask">The <see cref="Task"/> to be executed</param>
		''' <param name="pExecutionPlan">The <seealso cref="ExecutionPlan"/> which triggered the task execution</param>
		''' <param name="pParameterValues">The values to be applied to the task's parameters</param>
		''' <param name="pJobNumber">The number of the <see cref="ExecutionPlanJob"/> which triggered execution of that duty</param>
		''' <param name="pPlannedExecutionDateTimeUtc">The point in time in UTC, when the task execution was initially planned</param>
		''' <param name="pContinuationType">The type of task continuation after presence of an abortion condition</param>
		''' <param name="pException">An <see cref="Exception"/> object, which holds the reason for task abortion</param>
		Friend Sub New(pTask As Task, pExecutionPlan As ExecutionPlan, pParameterValues As IEnumerable(Of EvaluatedParameterValue), pJobNumber As Short, pPlannedExecutionDateTimeUtc As DateTime, pContinuationType As ExecutionDutyContinuationType, Optional pException As Exception = Nothing)
			' The parameter values, planned time, continuation type and optional exception are all
			' handled by the base class. Only the job number and plan are kept here.
			MyBase.New(pTask, pParameterValues, pPlannedExecutionDateTimeUtc, pContinuationType, pException)
			Me.JobNumber = pJobNumber
			Me.ExecutionPlan = pExecutionPlan
		End Sub

		''' <summary>
		''' <see cref="ExecutionDuty.GetOwner"/>
		''' </summary>
		''' <returns>nothing</returns>
		Friend Overrides Function GetOwner() As User
			'A scheduled task execution has no designated owner
			Return Nothing
		End Function

		''' <summary>
		''' <see cref="ExecutionDuty.GetAssociatedUser"/>
		''' </summary>
		''' <returns>nothing</returns>
		Friend Overrides Function GetAssociatedUser() As User
			'A scheduled task execution has no designated associated user
			Return Nothing
		End Function

	End Class
End Namespace
