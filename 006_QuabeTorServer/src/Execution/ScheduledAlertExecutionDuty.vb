Imports QuabeTor.Server.Persistency.Entities

Namespace Execution

	''' <summary>
	''' The execution of the task of an alert at a time its execution plan gives. The alert's user
	''' owns it.
	''' </summary>
	Friend Class ScheduledAlertExecutionDuty : Inherits ExecutionDuty

#Region "properties"
		Friend Overrides ReadOnly Property UsesAdditionalExecutor As Boolean = False
		Friend ReadOnly Property Alert As Alert = Nothing
		Friend ReadOnly Property ExecutionPlan As ExecutionPlan = Nothing
#End Region

		Friend Sub New(pAlert As Alert, pExecutionPlan As ExecutionPlan, pTask As Task, pPlannedExecutionDateTimeUtc As DateTime, pContinuationType As ExecutionDutyContinuationType, pException As Exception)
			MyBase.New(pTask, New EvaluatedParameterValue() {}, pPlannedExecutionDateTimeUtc, pContinuationType, pException)
			Me.Alert = pAlert
			Me.ExecutionPlan = pExecutionPlan
		End Sub

		Friend Overrides Function GetOwner() As User
			Return Me.Alert.User
		End Function

		Friend Overrides Function GetAssociatedUser() As User
			Return Me.Alert.User
		End Function

	End Class
End Namespace
