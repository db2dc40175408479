Imports QuabeTor.Server.Persistency.Entities

Namespace Execution

	''' <summary>
	''' The execution of the task of a subscription at a time its execution plan gives. The subscription's user
	''' owns it.
	''' </summary>
	Friend Class ScheduledSubscriptionExecutionDuty : Inherits ExecutionDuty

#Region "properties"
		Friend Overrides ReadOnly Property UsesAdditionalExecutor As Boolean = False
		Friend ReadOnly Property Subscription As Subscription = Nothing
		Friend ReadOnly Property ExecutionPlan As ExecutionPlan = Nothing
#End Region

		Friend Sub New(pSubscription As Subscription, pExecutionPlan As ExecutionPlan, pTask As Task, pPlannedExecutionDateTimeUtc As DateTime, pContinuationType As ExecutionDutyContinuationType, pException As Exception)
			MyBase.New(pTask, New EvaluatedParameterValue() {}, pPlannedExecutionDateTimeUtc, pContinuationType, pException)
			Me.Subscription = pSubscription
			Me.ExecutionPlan = pExecutionPlan
		End Sub

		Friend Overrides Function GetOwner() As User
			Return Me.Subscription.User
		End Function

		Friend Overrides Function GetAssociatedUser() As User
			Return Me.Subscription.User
		End Function

	End Class
End Namespace
