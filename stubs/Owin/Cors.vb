' Stand-in for Microsoft.Owin.Cors (UseCors with CorsOptions.AllowAll, the one policy the server
' uses): every origin, method and header is allowed, with credentials. A preflight request is
' answered here; any other request from an origin gets the allow headers and goes on.
Imports System.Runtime.CompilerServices
Imports Microsoft.Owin
Imports Microsoft.Owin.Cors

Namespace Microsoft.Owin.Cors

  Public Class CorsOptions
    Public Shared ReadOnly Property AllowAll As New CorsOptions()
  End Class

End Namespace

Namespace Owin

  Public Module CorsExtensions

    <Extension()>
    Public Function UseCors(pAppBuilder As IAppBuilder, pOptions As CorsOptions) As IAppBuilder
      Return AppBuilder.Add(pAppBuilder, Function(pNext) New CorsMiddleware(pNext))
    End Function

    Private Class CorsMiddleware
      Inherits OwinMiddleware

      Friend Sub New(pNext As OwinMiddleware)
        MyBase.New(pNext)
      End Sub

      Public Overrides Function Invoke(pContext As IOwinContext) As Task
        Dim lOrigin As String = pContext.Request.Headers("Origin")
        Dim lPreflightMethod As String = pContext.Request.Headers("Access-Control-Request-Method")

        If lOrigin Is Nothing Then Return [Next].Invoke(pContext)

        pContext.Response.Headers("Access-Control-Allow-Origin") = {lOrigin}
        pContext.Response.Headers("Access-Control-Allow-Credentials") = {"true"}

        If pContext.Request.Method = "OPTIONS" AndAlso lPreflightMethod IsNot Nothing Then
          pContext.Response.Headers("Access-Control-Allow-Methods") = {lPreflightMethod}
          If pContext.Request.Headers("Access-Control-Request-Headers") IsNot Nothing Then pContext.Response.Headers("Access-Control-Allow-Headers") = {pContext.Request.Headers("Access-Control-Request-Headers")}
          Return Task.CompletedTask
        End If

        Return [Next].Invoke(pContext)
      End Function

    End Class

  End Module

End Namespace
