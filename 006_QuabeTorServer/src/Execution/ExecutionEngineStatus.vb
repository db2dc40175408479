Namespace Execution
	''' <summary>
	''' Represents the current status of the <seealso cref="ExecutionEngine"/>.
	''' </summary>
	Friend Class ExecutionEngineStatus
		''' <summary>
		''' Gets the current state the execution engine
		''' </summary>
		Friend ReadOnly Property State As ExecutionEngineState = ExecutionEngineState.Stopped

		''' <summary>
		''' Gets the statuses of active and enqueued execution duties of the execution engine
		''' </summary>
		Friend ReadOnly Property DutyStatuses As New List(Of ExecutionDutyStatus)

		''' <summary>
		''' Creates a new <see cref="ExecutionEngineStatus"/> instance.
		''' </summary>
		''' <param name="pState">The current state the execution engine</param>
		Friend Sub New(pState As ExecutionEngineState)
			' Only State is set here. DutyStatuses starts empty and is filled by whoever builds
			' the status.
			Me.State = pState
		End Sub
	End Class
End Namespace
