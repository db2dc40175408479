' Builds a small HTML status page that shows whether the server answers and how the execution
' engine is doing. With fast=true it skips the engine entirely. Otherwise a feature flag decides
' whether state and executor count come from two separate engine calls or from one full status
' object. The response always carries the version in a "mad-version" header. Outside fast mode,
' any engine state other than Running turns the status code into 503.
Imports System.Text
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.FeatureFlags
Imports QuabeTor.Server.Runtime

Namespace Services.Designer

    ''' <summary>
    ''' Service for checking if <strong>Mail &amp; Deploy</strong> is running.
    ''' </summary>
    ''' <remarks>Use this service to notice when the main routine of <strong>Mail &amp; Deploy</strong> has stopped.</remarks>
    <Service("Heartbeat Service", False, {Http.HttpAuthenticationMethod.None})>
    Friend Class HeartbeatService
        Inherits Service

        '' ******************************************************************************************************************************
        '' FIELDS
        '' ******************************************************************************************************************************

        Private _AllowsCors As Boolean = True


        '' ******************************************************************************************************************************
        '' PROPERTIES
        '' ******************************************************************************************************************************

        '''<exclude/>
        Friend Overrides ReadOnly Property AllowsCors As Boolean
            Get
                Return _AllowsCors
            End Get
        End Property


        '' ******************************************************************************************************************************
        '' FUNCTIONS
        '' ******************************************************************************************************************************

        ''' <exclude/>
        Friend Overrides Function PerformAuthorization(pUser As Persistency.Entities.User) As Boolean
            Return True
        End Function

        ''' <exclude/>
        Friend Overrides Function GetResponse(pRequest As Http.HttpRequest) As Http.HttpResponse
            ' These defaults show only if no engine query replaces them; fast mode never prints
            ' them and skips the status check below.
            Dim lEngineState As ExecutionEngineState = ExecutionEngineState.Stopped
            Dim lExecutors As Integer = -1
            Dim lResponse As Http.HttpResponse = Nothing
            ' Only the exact value "true" enables fast mode; a value such as "1" leaves it off.
            Dim lFastMode As Boolean = False
            Dim lContent As New StringBuilder

            ' Compile content.
            lFastMode = (pRequest.Parameters.ContainsKey("fast") AndAlso pRequest.Parameters("fast") = "true")

            lContent.AppendLine("<html><body>")
            ' Written in every case, because it only confirms that the HTTP service answered; the
            ' engine's real state appears below.
            lContent.AppendLine("<b><span style='color:green;'>Mail & Deploy is running!</span></b><br>")
            lContent.AppendLine("<b>EXECUTION ENGINE:</b><br>")

            If (lFastMode) Then
                ' Fast mode reports nothing about the engine, so monitors can use it without
                ' triggering any engine query.
                lContent.AppendLine($"State: Not checked<br>")
                lContent.AppendLine($"Executions: Unknown")
            Else
                ' With the flag on, state and executor count come from two separate calls and may
                ' reflect slightly different moments.
                If (FeatureFlagService.Instance.EnableFastExecutorStatusCalculation) Then
                    lEngineState = RuntimeContext.ExecutionEngine.GetExecutionEngineState
                    lExecutors = RuntimeContext.ExecutionEngine.GetExecutorCount
                Else
                    ' With the flag off, both values come from one status object, and the executor
                    ' count is the number of its DutyStatuses entries.
                    Dim lEngineStatus As ExecutionEngineStatus = RuntimeContext.ExecutionEngine.GetStatus

                    lEngineState = lEngineStatus.State
                    lExecutors = lEngineStatus.DutyStatuses.Count
                End If

                ' The enum value is printed by name, so a Running engine shows "State: Running".
                lContent.AppendLine($"State: {lEngineState}<br>")
                lContent.AppendLine($"Executions: {lExecutors}")
            End If

            lContent.AppendLine("</body></html>")

            ' Returns.
            lResponse = Http.HttpResponse.FromHtmlCode(lContent.ToString)
            ' The version header is added in both modes, after the HTML body is built.
            lResponse.CustomHeaders.Add("mad-version", RuntimeContext.VersionCaption)

            ' Set status.
            If (Not lFastMode AndAlso lEngineState <> ExecutionEngineState.Running) Then
                ' A Stopped engine, or any state other than Running, yields 503 even though the
                ' page still says the server is running; in fast mode the code stays at its
                ' default.
                lResponse.HttpStatusCode = Net.HttpStatusCode.ServiceUnavailable
            End If

            ' Every path returns an HTML response; this method throws no error of its own.
            Return lResponse
        End Function

    End Class

End Namespace
