' Stand-in for the UseWebApi extension of the Web API OWIN host (its package needs OWIN, which is not
' to be had here). It hands each request on to Web API's own HttpServer for the given configuration
' and copies the answer into the OWIN response. "MS_OwinContext" on the request message holds the
' OWIN context, and the request context's principal is the listener's user.
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Web.Http
Imports System.Web.Http.Controllers
Imports System.Web.Http.Routing
Imports Microsoft.Owin

Namespace Owin

  Public Module WebApiAppBuilderExtensions

    <Extension()>
    Public Function UseWebApi(pAppBuilder As IAppBuilder, pConfiguration As HttpConfiguration) As IAppBuilder
      Return AppBuilder.Add(pAppBuilder, Function(pNext) New WebApiMiddleware(pNext, New HttpServer(pConfiguration)))
    End Function

    Private Class WebApiMiddleware
      Inherits OwinMiddleware

      Private ReadOnly Server As HttpServer
      Private ReadOnly Invoker As HttpMessageInvoker

      Friend Sub New(pNext As OwinMiddleware, pServer As HttpServer)
        MyBase.New(pNext)
        Server = pServer
        Invoker = New HttpMessageInvoker(pServer, False)
      End Sub

      Public Overrides Async Function Invoke(pContext As IOwinContext) As Task
        Dim lRequest As OwinRequest = pContext.Request

        Using lMessage As New HttpRequestMessage(New HttpMethod(lRequest.Method), lRequest.Uri)
          lMessage.Content = New StreamContent(lRequest.Body)

          For Each lName As String In lRequest.Headers.AllKeys
            If Not lMessage.Headers.TryAddWithoutValidation(lName, lRequest.Headers(lName)) Then lMessage.Content.Headers.TryAddWithoutValidation(lName, lRequest.Headers(lName))
          Next

          lMessage.Properties("MS_OwinContext") = pContext
          lMessage.SetRequestContext(New HttpRequestContext() With {.Configuration = Server.Configuration, .Principal = lRequest.User, .IsLocal = lRequest.IsLocal, .Url = New UrlHelper(lMessage), .VirtualPathRoot = Server.Configuration.VirtualPathRoot})

          Using lAnswer As HttpResponseMessage = Await Invoker.SendAsync(lMessage, CancellationToken.None)
            pContext.Response.StatusCode = CInt(lAnswer.StatusCode)

            For Each lHeader In lAnswer.Headers.Concat(If(lAnswer.Content?.Headers, Enumerable.Empty(Of KeyValuePair(Of String, IEnumerable(Of String)))))
              pContext.Response.Headers(lHeader.Key) = lHeader.Value.ToArray()
            Next

            If lAnswer.Content IsNot Nothing Then Await lAnswer.Content.CopyToAsync(pContext.Response.Body)
          End Using
        End Using
      End Function

    End Class

  End Module

End Namespace
