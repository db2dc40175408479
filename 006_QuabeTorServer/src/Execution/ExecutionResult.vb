Imports QuabeTor.Server.Persistency.Entities

Namespace Execution
	''' <summary>
	''' Represents the result of a task execution, which is done by an <see cref="Executor"/> instance.
	''' </summary>
	Friend Class ExecutionResult

#Region "properties"
		Friend ReadOnly Property Duty As ExecutionDuty = Nothing
		Friend ReadOnly Property Log As ExecutionLog = Nothing
		Friend ReadOnly Property Type As ExecutionResultType = ExecutionResultType.Aborted
		Friend ReadOnly Property StartDateTimeUtc As DateTime = Date.MaxValue
		Friend ReadOnly Property EndDateTimeUtc As DateTime = Date.MaxValue
		Friend ReadOnly Property CreatedReportDocuments As New List(Of ReportDocument)
#End Region

		''' <summary>
		''' Creates a new <see cref="ExecutionResult"/> instance.
		''' </summary>
		''' <param name="pDuty">The <see cref="ExecutionDuty"/> that was executed</param>
		''' <param name="pLog">The <seealso cref="ExecutionLog"/> that was filled during the task execution</param>
		''' <param name="pType">The result type</param>
		''' <param name="pStartDateTimeUtc">The point in time, when the task execution was started (UTC)</param>
		''' <param name="pEndDateTimeUtc">The point in time, when the task execution ended (UTC)</param>
		''' <param name="pCreatedReportDocuments">All <see cref="ReportDocument"/> objects that were created during task execution</param>
		Friend Sub New(pDuty As ExecutionDuty, pLog As ExecutionLog, pType As ExecutionResultType, pStartDateTimeUtc As DateTime, pEndDateTimeUtc As DateTime, ParamArray pCreatedReportDocuments As ReportDocument())

			' Every property is assigned here, so the Aborted and MaxValue initializers never show
			' on a constructed instance.
			Me.Duty = pDuty
			Me.Log = pLog
			Me.Type = pType
			Me.StartDateTimeUtc = pStartDateTimeUtc
			Me.EndDateTimeUtc = pEndDateTimeUtc

			' ParamArray lets callers leave out the documents. An omitted argument arrives as an
			' empty array, so the list stays empty for aborted, failed and stopped runs. An
			' explicit Nothing would make AddRange throw.
			CreatedReportDocuments.AddRange(pCreatedReportDocuments)

		End Sub

	End Class
End Namespace
