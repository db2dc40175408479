Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Threading
Imports QuabeTor.Server.Services.Metrics

Namespace Execution

	''' <summary>
	''' Executes a single task in its own monitored thread. The execution result is reported to the <see cref="ExecutionEngine"/> with an event.
	''' </summary>
	Friend Class Executor
		Inherits Lockable

#Region "properties"
		Private ReadOnly Property Engine As ExecutionEngine = Nothing
		Friend ReadOnly Property DutyGroupKey As String = String.Empty
		Friend ReadOnly Property Duty As ExecutionDuty = Nothing
		Private Property Context As TaskExecutionContext = Nothing
		Private Property Result As ExecutionResult = Nothing
		Private Property MonitorThread As System.Threading.Thread = Nothing
		Private Property ExecutionThread As System.Threading.Thread = Nothing
		''' <summary>
		''' Captured when the Executor is constructed, before either thread starts. Reported start
		''' times and durations therefore include thread start-up.
		''' </summary>
		Private ReadOnly Property StartDateTimeUtc As Date = Date.UtcNow
		Private Property IsAbortionRequested As Boolean = False
#End Region

		''' <summary>
		''' Creates a new <see cref="Executor"/> instance and starts a thread, which monitors and executes a new task.
		''' </summary>
		''' <param name="pEngine">The <seealso cref="ExecutionEngine"/> executing this instace</param>
		''' <param name="pDutyGroupKey">A <see cref="String"/>, which identifies the duty group of the executed duty; or null, if the duty is no member of a group.</param>
		''' <param name="pDuty">The <seealso cref="ExecutionDuty"/> to be executed</param>
		Friend Sub New(pEngine As ExecutionEngine, pDutyGroupKey As String, pDuty As ExecutionDuty)

			Me.Engine = pEngine
			Me.DutyGroupKey = pDutyGroupKey
			Me.Duty = pDuty
			Me.Context = New TaskExecutionContext(pDuty)
			Me.Context.Culture = ServerConfiguration.Read().DefaultCulture

			' The constructor starts execution itself; an Executor is running as soon as it
			' exists.
			Me.MonitorThread = ThreadSupporter.CreateThread(AddressOf ExecuteMonitoredDuty)
			Me.MonitorThread.Name = "Executor.ExecuteMonitoredDuty"
			Me.MonitorThread.Start()
			Monitoring.Instance.IncrementThreadStart(Me.MonitorThread.Name)

		End Sub

		''' <summary>
		''' Aborts the execution of the duty and waits for its termination.
		''' </summary>
		''' <remarks><b>Warning:</b> If the execution duty contains an infinite loop, not calling a .Net Framework method and not blocking a UI thread, it cannot be terminated. In that case, the calling thread will block endlessly.
		''' See https://docs.microsoft.com/en-us/dotnet/core/compatibility/core-libraries/5.0/thread-abort-obsolete for further information.</remarks>
		Friend Sub AbortDutyExecution()

			AbortDutyExecutionAsync()
			WaitForEnd()

		End Sub

		''' <summary>
		''' Sends an abortion command to the running task and returns immediatelly.
		''' </summary>
		Friend Sub AbortDutyExecutionAsync()

			Using Me.CreateLock()
				' Only sets a flag. The monitor thread polls it once per second, so the abort
				' begins up to about a second later.
				Me.IsAbortionRequested = True
			End Using

		End Sub

		''' <summary>
		''' Returns as soon as the <see cref="Executor"/> instance is no longer running.
		''' </summary>
		Friend Sub WaitForEnd()

			' Returns only after the monitor thread has ended, which is after it has passed the
			' result to the engine.
			Do
				Using Me.CreateLock()
					If Me.MonitorThread Is Nothing Then Exit Do
					If Me.MonitorThread.IsAlive = False Then Exit Do
				End Using
				System.Threading.Thread.Sleep(TimeSpan.FromMilliseconds(50))
			Loop

		End Sub

		''' <summary>
		''' Returns the <see cref="ExecutionDutyStatus"/> of the duty, the <see cref="Executor"/> is executing or null, if the <see cref="Executor"/> is not executing a duty.
		''' </summary>
		Friend Function GetDutyStatus() As ExecutionDutyStatus

			Using Me.CreateLock()
				Return New ExecutionDutyStatus(Me.Duty, Me.Context.Log, Me.StartDateTimeUtc)
			End Using

		End Function

		''' <summary>
		''' Starts a new thread to execute the duty. Terminates the thread, if it exceeds the execution timeout or if the <see cref="Executor"/> is halted.
		''' </summary>
		Private Sub ExecuteMonitoredDuty()

			Dim executionTimeWatch As New System.Diagnostics.Stopwatch
			Dim abortionRequested As Boolean = False
			Dim abortionNeeded As Boolean = False
			Dim abortionReason As String = String.Empty

			Me.ExecutionThread = ThreadSupporter.CreateThread(AddressOf ExecuteDuty)
			Me.ExecutionThread.Name = "Executor.ExecuteDuty"
			Me.ExecutionThread.Start()
			Monitoring.Instance.IncrementThreadStart(Me.ExecutionThread.Name)

			executionTimeWatch.Start()

			Do

				If Me.ExecutionThread.IsAlive = False Then Exit Do

				Using Me.CreateLock()
					abortionRequested = Me.IsAbortionRequested
				End Using
				If abortionRequested Then
					abortionNeeded = True
					abortionReason = "abort"
				End If
				' TimeSpan.MinValue means the task has no timeout.
				If Me.Duty.Task.Timeout <> TimeSpan.MinValue Then
					' Measured from when monitoring starts and checked once per second. A 30 s
					' timeout can therefore fire at about 31 s.
					If executionTimeWatch.Elapsed > Me.Duty.Task.Timeout Then
						abortionNeeded = True
						abortionReason = "timeout"
					End If
				End If

				If abortionNeeded Then

					' The reason string becomes the ExceptionState of the ThreadAbortException
					' raised in the execution thread.
					Me.ExecutionThread.Abort(abortionReason)
					' Gives the thread 10 s to unwind. After that, external processes started by
					' the task are killed and the wait continues without limit.
					If Me.ExecutionThread.Join(TimeSpan.FromSeconds(10)) Then
						Exit Do
					Else
						' A failure while killing processes is ignored so that the join below
						' still happens.
						Try
							Me.Context.KillExternalProcesses()
						Catch ex As Exception
						End Try
						' Unbounded join: if the thread never ends, this monitor thread and the
						' engine notification block forever.
						Me.ExecutionThread.Join()
						Exit Do
					End If

				End If

				System.Threading.Thread.Sleep(TimeSpan.FromSeconds(1))
			Loop
			' Reached only after the execution thread has ended, so ExecuteDuty has had its chance
			' to set Result. Tracked e-mail reports are collected from the context here, not from
			' the result.
			Me.Engine.FinishExecution(Me.Result, Me.Context.GetTrackedEMailReports())

		End Sub

		''' <summary>
		''' Executes the task of the duty and notifies the engine, if its execution is completed.
		''' </summary>
		Private Sub ExecuteDuty()

			Dim currentWorkspace As Workspace = Nothing

			Try

				' Saves the ambient workspace so that Finally can restore it, even after an abort.
				currentWorkspace = Workspace.Current
				Workspace.Current = Me.Duty.Task.Workspace
				TaskExecutionContext.Current = Me.Context

				Me.Duty.Task.Execute(Me.Duty.TaskParameterValues)

				Me.Result = New ExecutionResult(Me.Duty, Me.Context.Log, ExecutionResultType.Success, Me.StartDateTimeUtc, DateTime.UtcNow, Me.Context.CreatedReportDocuments.ToArray())

			Catch ex As System.Threading.ThreadAbortException
				' An abort that arrives after the Success result was built keeps that result.
				If Me.Result Is Nothing Then
					Me.Result = New ExecutionResult(Me.Duty, Me.Context.Log, ExecutionResultType.Aborted, Me.StartDateTimeUtc, DateTime.UtcNow)
				End If

			Catch ex As StopTaskExecutionException
				' A deliberate stop counts as Success, but any created report documents are not
				' passed on.
				Me.Result = New ExecutionResult(Me.Duty, Me.Context.Log, ExecutionResultType.Success, Me.StartDateTimeUtc, DateTime.UtcNow)

			Catch ex As Exception
				' Any other exception yields Failed; created report documents are dropped here as
				' well.
				Me.Result = New ExecutionResult(Me.Duty, Me.Context.Log, ExecutionResultType.Failed, Me.StartDateTimeUtc, DateTime.UtcNow)

			Finally
				' Runs on success, stop, failure and abort alike, because ThreadAbortException
				' still executes Finally blocks.
				Me.Context.Shutdown()
				TaskExecutionContext.Current = Nothing
				Workspace.Current = currentWorkspace
			End Try

		End Sub

	End Class
End Namespace
