' Queues a task for deferred execution by storing an execution request rather than running the
' task here. Execute loads the task named by TaskId and computes a planned UTC start from the
' optional Delay. It turns the optional Parameters text into parameter values, then persists an
' ExecuteTaskRequest that is marked unprocessed and tagged as coming from the API service. The
' reply is the new request's id, or the converted repository result when persisting fails.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Interop
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Api.Methods

	''' <ignore />
	Friend Class ExecuteTaskAsync
		Inherits ApiMethod

		Friend Sub New(ByVal pRequest As HttpRequest)
			MyBase.New(pRequest)
		End Sub

		Friend Overrides Function Execute() As IInteropObject
			Dim lTask As Persistency.Entities.Task = Nothing
			Dim lPlannedExecutionDateTime As DateTime = DateTime.UtcNow
			Dim lExecuteTaskRequest As ExecuteTaskRequest = Nothing
			Dim lRepositoryOperationResult As RepositoryOperationResult = Nothing
			Dim lParameterValues As New List(Of ParameterValue)()

			Me.ValidateParameters(ApiMethod.ParameterValidationType.All, "TaskId")
			' New Guid throws a FormatException when TaskId is not valid Guid text, so a malformed
			' id fails before anything is stored.
			lTask = RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.Task)(New Guid(Me.Request.Parameters("TaskId")))
			If (Me.Request.Parameters.ContainsKey("Delay")) Then
				' Delay is a whole number of seconds added to the current UTC time; for example,
				' Delay=90 at 10:00:00 gives 10:01:30. Text that is not an integer makes
				' Convert.ToInt32 throw.
				lPlannedExecutionDateTime = lPlannedExecutionDateTime.Add(TimeSpan.FromSeconds(Convert.ToInt32(Me.Request.Parameters("Delay"))))
			End If
			If (Me.Request.Parameters.ContainsKey("Parameters")) Then
				' The text holds pairs separated by "|", each written "name:values" with values
				' separated by ";". For example, "A:x;#2.5|B:" gives A the string "x" and the
				' decimal 2.5, and gives B no values. A pair without ":" uses its whole text as
				' both the name and its single value. With extra colons, as in "A:x:y", only the
				' part after the last colon is used.
				For Each lParameterPair As String In Me.Request.Parameters("Parameters").Split("|"c)
					lParameterValues.Add(New ParameterValue())
					With lParameterValues.Last()
						.ParameterName = lParameterPair.Split(":"c).First()
						If (lParameterPair.Split(":"c).Last() <> String.Empty) Then
							For Each lParameterValue As String In lParameterPair.Split(":"c).Last().Split(";"c)
								' Items that start with "#" become decimal constants; all others
								' become string constants, including an empty item such as the one
								' between ";;".
								If (lParameterValue.Length = 0 OrElse Not lParameterValue.StartsWith("#")) Then
									.Values.Add(QuabeTor.Server.Persistency.Entities.Expression.FromConstant(lParameterValue))
								Else
									' Invariant culture makes "." the decimal separator whatever
									' the server locale is, so "#1.5" gives 1.5. A bare "#" leaves
									' empty text, and Convert.ToDecimal throws on it.
									.Values.Add(QuabeTor.Server.Persistency.Entities.Expression.FromConstant(Convert.ToDecimal(lParameterValue.Substring(1), System.Globalization.CultureInfo.InvariantCulture)))
								End If
							Next
						End If
					End With
				Next
			End If

			lExecuteTaskRequest = New ExecuteTaskRequest()
			lExecuteTaskRequest.Task = lTask
			lExecuteTaskRequest.User = ServiceRequestContext.User
			lExecuteTaskRequest.Origin = Persistency.Entities.Request.RequestOrigin.ApiService
			lExecuteTaskRequest.PlannedExecutionDateTimeUtc = CType(lPlannedExecutionDateTime, NeutralDateTime)
			lExecuteTaskRequest.HasBeenProcessed = False
			With lExecuteTaskRequest
				.ParameterValues.AddRange(lParameterValues)
				' Persist runs only after the task, user, time and parameter values are all set,
				' so the stored request is complete.
				lRepositoryOperationResult = .Persist()
			End With

			' On failure the caller gets the converted repository result instead of a Guid, so the
			' two outcomes differ by the structure type that is returned.
			If (Not lRepositoryOperationResult.Success) Then
				Return Interop.InteropConverter.ConvertRepositoryOperationResultToInteropStructure(lRepositoryOperationResult)
			End If

			Return New GuidStructure(lExecuteTaskRequest.Id)
		End Function

		Friend Overrides ReadOnly Property RequiredHttpRequestMethod() As String
			Get
				Return "POST"
			End Get
		End Property

	End Class

End Namespace
