Imports QuabeTor.Server.Persistency.Entities

Namespace Execution

	''' <summary>
	''' Represents the execution of a <see cref="Task"/> which is initiated by a user.
	''' </summary>
	Friend Class ReportPreviewTaskExecutionDuty : Inherits ExecutionDuty

#Region "properties"
		''' <summary>
		''' Previews set this True, while scheduled duties set it False.
		''' </summary>
		Friend Overrides ReadOnly Property UsesAdditionalExecutor As Boolean = True
		Friend ReadOnly Property User As User = Nothing
#End Region

		''' <summary>
		''' Creates a new <see cref="ReportPreviewTaskExecutionDuty"/> instance.
		''' </summary>
		''' <param name="pTask">The <see cref="Entities.Task"/> to be executed</param>
		''' <param name="pUser">The <seealso cref="User"/> who initiated the report preview</param>
		Friend Sub New(pTask As Task, pUser As User)
			' A preview has no parameter values, is planned for the moment of creation and always
			' uses the Execute continuation.
			MyBase.New(pTask, New EvaluatedParameterValue() {}, DateTime.UtcNow, ExecutionDutyContinuationType.Execute)
			Me.User = pUser
		End Sub

		''' <summary>
		''' <see cref="ExecutionDuty.GetOwner"/>
		''' </summary>
		''' <returns>the user who initiated the report preview</returns>
		Friend Overrides Function GetOwner() As User
			' Owner and associated user are the same initiating user.
			Return Me.User
		End Function

		''' <summary>
		''' <see cref="ExecutionDuty.GetAssociatedUser"/>
		''' </summary>
		''' <returns>the user who initiated the report preview</returns>
		Friend Overrides Function GetAssociatedUser() As User
			Return Me.User
		End Function

	End Class
End Namespace
