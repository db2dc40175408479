' OWIN middleware that times each request through the rest of the pipeline, then records the
' method, path, RequestType query value, status code and elapsed milliseconds in the monitoring
' metrics.
Imports Microsoft.Owin

Public Class HttpMetricLoggingMiddleware
	Inherits OwinMiddleware

#Region "Construction and Destruction"

	Public Sub New(ByVal pNext As OwinMiddleware)
		MyBase.New(pNext)
	End Sub

#End Region

#Region "Methods"

	Public Overrides Function Invoke(context As IOwinContext) As Task
		Dim lStopwatch As Stopwatch = Stopwatch.StartNew()

		Me.Next.Invoke(context).Await()

		' Errors while recording are swallowed so metrics never fail a request; if the pipeline
		' throws, nothing is recorded.
		Try
			Services.Metrics.Monitoring.Instance.IncrementHttpRequestTotal(context.Request.Method, context.Request.Uri.AbsolutePath, context.Request.Query("RequestType"), context.Response.StatusCode, lStopwatch.Elapsed.TotalMilliseconds)
		Catch

		End Try

		Return Task.CompletedTask
	End Function

#End Region

End Class
