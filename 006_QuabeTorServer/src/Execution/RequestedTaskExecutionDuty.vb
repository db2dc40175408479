Imports QuabeTor.Server.Persistency.Entities

Namespace Execution

	''' <summary>
	''' The execution of a task that a request (API, designer or hub) asked for. The request's user
	''' owns it.
	''' </summary>
	Friend Class RequestedTaskExecutionDuty : Inherits ExecutionDuty

#Region "properties"
		Friend Overrides ReadOnly Property UsesAdditionalExecutor As Boolean = False
		Friend Overrides ReadOnly Property JobNumber As Short = Short.MinValue
		Friend ReadOnly Property Request As Request = Nothing
#End Region

		Friend Sub New(pTask As Task, pRequest As Request, pParameterValues As IEnumerable(Of EvaluatedParameterValue), Optional pJobNumber As Short = Short.MinValue)
			Me.New(pTask, pRequest, pParameterValues, ExecutionDutyContinuationType.Execute, Nothing)
			Me.JobNumber = pJobNumber
		End Sub

		Friend Sub New(pTask As Task, pRequest As Request, pParameterValues As IEnumerable(Of EvaluatedParameterValue), pContinuationType As ExecutionDutyContinuationType, pException As Exception)
			MyBase.New(pTask, pParameterValues, DateTime.UtcNow, pContinuationType, pException)
			Me.Request = pRequest
		End Sub

		Friend Overrides Function GetOwner() As User
			Return Me.Request.User
		End Function

		Friend Overrides Function GetAssociatedUser() As User
			Return Me.Request.User
		End Function

	End Class
End Namespace
