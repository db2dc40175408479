' Handles a POST API call that queues a task execution and waits for its outcome. It loads the
' task named by TaskId and computes a planned UTC time from an optional Delay in seconds. It
' parses an optional Parameters string into parameter values and persists them with an
' ExecuteTaskRequest. It then polls the repository once per second until the request is marked
' processed, and returns the matching past execution record.
Imports System.Globalization
Imports QuabeTor.Interop
Imports QuabeTor.Server.Interop
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime

Namespace Services.Api.Methods

  Friend Class ExecuteTask
    Inherits ApiMethod

    Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "POST"

    Friend Sub New(pRequest As Http.HttpRequest)
      MyBase.New(pRequest)
    End Sub

    Friend Overrides Function Execute() As IInteropObject
      Dim vTask As Persistency.Entities.Task = Nothing
      Dim vPlannedExecutionDateTimeUtc As Date = DateTime.UtcNow
      Dim vRequest As ExecuteTaskRequest = Nothing
      Dim vParameterValues As New List(Of ParameterValue)
      Dim vResult As RepositoryOperationResult = Nothing

      ValidateParameters(ParameterValidationType.All, "TaskId")

      vTask = RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.Task)(New Guid(Request.Parameters("TaskId")))
      If Request.Parameters.ContainsKey("Delay") = True Then
        ' Delay is whole seconds added to the current UTC time, so Delay=30 plans execution 30
        ' seconds from now; a non-integer value makes Convert.ToInt32 throw.
        vPlannedExecutionDateTimeUtc = vPlannedExecutionDateTimeUtc.Add(TimeSpan.FromSeconds(Convert.ToInt32(Request.Parameters("Delay"))))
      End If

      If Request.Parameters.ContainsKey("Parameters") = True Then
        ' Entries are split at "|", a name from its values at ":", and values at ";". For example,
        ' "Count:#5;abc|Flag:" yields Count with 5 and "abc", and Flag with no values. Only the
        ' first and last ":" segments are read.
        For Each vValues As String In Request.Parameters("Parameters").Split("|"c)
          vParameterValues.Add(New ParameterValue)
          With vParameterValues.Last
            .ParameterName = vValues.Split(":"c).First
            If vValues.Split(":"c).Last <> String.Empty Then
              For Each vSingleValue As String In vValues.Split(":"c).Last.Split(";"c)
                ' A leading "#" marks a decimal parsed with the invariant culture, so "#1.5"
                ' becomes 1.5; empty or unmarked values stay strings.
                If vSingleValue.Length = 0 OrElse vSingleValue.StartsWith("#") = False Then
                  .Values.Add(Expression.FromConstant(vSingleValue))
                Else
                  .Values.Add(Expression.FromConstant(Convert.ToDecimal(vSingleValue.Substring(1), CultureInfo.InvariantCulture)))
                End If
              Next
            End If
          End With
        Next
      End If

      vRequest = New ExecuteTaskRequest With {
        .Task = vTask,
        .User = ServiceRequestContext.User,
        .Origin = Persistency.Entities.Request.RequestOrigin.ApiService,
        .PlannedExecutionDateTimeUtc = CType(vPlannedExecutionDateTimeUtc, Data.NeutralDateTime),
        .HasBeenProcessed = False
      }
      With vRequest
        .ParameterValues.AddRange(vParameterValues)

        vResult = .Persist()
      End With
      ' A failed persist is returned at once, so no polling happens for a request that was never
      ' stored.
      If vResult.Success = False Then Return InteropConverter.ConvertRepositoryOperationResultToInteropStructure(vResult)

      ' The request is re-queried each pass to see the engine's latest HasBeenProcessed flag.
      ' Processing is checked before engine state, so a finished request still returns even if the
      ' engine has since stopped. There is no other timeout.
      Do
        vRequest = CType(RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.Request)(vRequest.Id), ExecuteTaskRequest)
        If vRequest.HasBeenProcessed = True Then Exit Do
        If RuntimeContext.ExecutionEngine.GetExecutionEngineState = Execution.ExecutionEngineState.Stopped Then Throw New Exception("The execution engine is not running, so the request has not been processed.")
        System.Threading.Thread.Sleep(TimeSpan.FromSeconds(1))
      Loop

      ' First throws if no execution record references this request.
      Return InteropConverter.ConvertToInteropStructure(RuntimeContext.Repository.QueryEntities(Of PastRequestedTaskExecution)(
        New EntityPropertyQueryCondition(NameOf(Persistency.Entities.PastRequestedTaskExecution.Request), EntityPropertyQueryOperator.Equals, vRequest)
      ).First)
    End Function

  End Class

End Namespace
