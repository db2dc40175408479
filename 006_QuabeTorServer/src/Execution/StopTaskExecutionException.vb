Namespace Execution

	''' <summary>
	''' Thrown by StopTaskExecutionAction to end the running task execution on purpose.
	''' </summary>
	Friend Class StopTaskExecutionException
		Inherits Exception

		Friend Sub New()
			MyBase.New("The task execution was stopped by a stop task execution action.")
		End Sub

	End Class
End Namespace
