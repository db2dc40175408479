' OWIN middleware that logs any exception escaping the rest of the pipeline and then rethrows it,
' so the failure still propagates. If the logging itself fails, it breaks into the debugger.
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Logging
Imports Microsoft.Owin

Public Class HttpGlobalExceptionHandler
	Inherits OwinMiddleware

#Region "Construction and Destruction"

	Public Sub New(ByVal [next] As OwinMiddleware)
		MyBase.New([next])
	End Sub

#End Region

#Region "Methods"

	Public Overrides Function Invoke(context As IOwinContext) As Task
		Try
			Me.Next.Invoke(context).Await()
		Catch ex As Exception
			Try
				HttpServer.LogWriter.WriteDebugException(NameOf(HttpGlobalExceptionHandler), ex)
			Catch lInnerEx As Exception
				Debugger.Break()
			End Try

			Throw
		End Try

		Return Task.CompletedTask
	End Function

#End Region

End Class
