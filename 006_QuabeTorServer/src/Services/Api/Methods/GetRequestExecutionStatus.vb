' Reports the status of a requested task execution by looking in three places in order. Execute
' first scans the execution engine's current duty statuses for a requested-task duty whose request
' ID matches, and returns that live status. Failing that, it queries the repository for a recorded
' past execution of the same request. When neither is found it reports NotStarted, so a running
' execution always wins over a stored record.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Runtime.RuntimeContext
Imports QuabeTor.Interop
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Interop

Namespace Services.Api.Methods

    ''' <summary>
    ''' Represents the "GetRequestExecutionStatus" API method. This method is used to query the status of a request execution.
    ''' </summary>
    Friend Class GetRequestExecutionStatus

        Inherits ApiMethod

        '*************************************************************************************************************************
        '* Main
        '*************************************************************************************************************************

#Region "Main"

        ''' <see cref="ApiMethod.RequiredHttpRequestMethod" />
        Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"

        ''' <summary>
        ''' Creates a new instance.
        ''' </summary>
        ''' <param name="pRequest">HTTP request.</param>
        Friend Sub New(pRequest As HttpRequest)

            ' The request is handed to the base class, and Execute reads RequestId from it.
            MyBase.New(pRequest)

        End Sub

#End Region

        '*************************************************************************************************************************
        '* API Method members
        '*************************************************************************************************************************

#Region "API Method members"

        ''' <see cref="ApiMethod.Execute" />
        Friend Overrides Function Execute() As IInteropObject

            Dim PastRequestedTaskExecution As PastTaskExecution = Nothing
            Dim RequestId As Guid = Guid.Empty

            ' RequestId is required, and New Guid below throws a FormatException for text that is
            ' not a GUID.
            Me.ValidateParameters(ApiMethod.ParameterValidationType.All, "RequestId")

            RequestId = New Guid(Request.Parameters("RequestId"))
            ' Each entry is one duty the engine currently holds, together with that duty's status.
            For Each ExecutionDutyStatus In RuntimeContext.ExecutionEngine.GetStatus.DutyStatuses

                ' The TypeOf test runs first and AndAlso short-circuits, so CastAs is only reached
                ' for RequestedTaskExecutionDuty instances.
                If (TypeOf ExecutionDutyStatus.Duty Is RequestedTaskExecutionDuty AndAlso ExecutionDutyStatus.Duty.CastAs(Of RequestedTaskExecutionDuty).Request.Id = RequestId) Then

                    ' The first matching live duty answers the call, and the repository is not
                    ' consulted.
                    Return InteropConverter.ConvertToInteropStructure(ExecutionDutyStatus)

                End If

            Next

            ' The Request property is compared directly with the GUID, and FirstOrDefault yields
            ' Nothing when no past execution is recorded.
            PastRequestedTaskExecution = RuntimeContext.Repository.QueryEntities(Of PastRequestedTaskExecution) _
                (New EntityPropertyQueryCondition(NameOf(Persistency.Entities.PastRequestedTaskExecution.Request), EntityPropertyQueryOperator.Equals, RequestId)).FirstOrDefault

            If (PastRequestedTaskExecution IsNot Nothing) Then

                Return InteropConverter.ConvertToInteropStructure(PastRequestedTaskExecution)

            Else

                ' An ID that is neither running nor recorded, including one that never existed,
                ' yields NotStarted rather than an exception.
                Return New ExecutionStatusStructure With {.Status = ExecutionStatus.NotStarted}

            End If

        End Function

#End Region

    End Class

End Namespace
