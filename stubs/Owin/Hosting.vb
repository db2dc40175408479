' Stand-in for the OWIN self-host that the server's HttpServer starts (Owin's IAppBuilder with
' Use(Of T), Microsoft.Owin.Hosting's StartOptions and WebApp.Start); the OWIN packages are not to be
' had here. It listens with System.Net.HttpListener on the given URLs and runs each request through
' the middleware chain that the startup built, in the order it was built.
Imports System.Net
Imports System.Runtime.CompilerServices
Imports Microsoft.Owin

Namespace Owin

  Public Interface IAppBuilder
    ReadOnly Property Properties As IDictionary(Of String, Object)
  End Interface

  ''' <summary>The builder handed to the startup: "System.Net.HttpListener" holds the listener that is not started yet.</summary>
  Friend Class AppBuilder
    Implements IAppBuilder

    Private ReadOnly Middlewares As New List(Of Func(Of OwinMiddleware, OwinMiddleware))

    Public ReadOnly Property Properties As IDictionary(Of String, Object) = New Dictionary(Of String, Object) Implements IAppBuilder.Properties

    Friend Shared Function [Add](pAppBuilder As IAppBuilder, pMiddleware As Func(Of OwinMiddleware, OwinMiddleware)) As IAppBuilder
      CType(pAppBuilder, AppBuilder).Middlewares.Add(pMiddleware)
      Return pAppBuilder
    End Function

    ''' <summary>Joins the middlewares from the last to the first; a request that passes them all gets 404.</summary>
    Friend Function Build() As OwinMiddleware
      Dim lNext As OwinMiddleware = New NotFoundMiddleware()

      For lIndex As Integer = Middlewares.Count - 1 To 0 Step -1
        lNext = Middlewares(lIndex)(lNext)
      Next

      Return lNext
    End Function

    Private Class NotFoundMiddleware
      Inherits OwinMiddleware

      Public Sub New()
        MyBase.New(Nothing)
      End Sub

      Public Overrides Function Invoke(pContext As IOwinContext) As Task
        pContext.Response.StatusCode = 404
        Return Task.CompletedTask
      End Function
    End Class

  End Class

  Public Module AppBuilderUseExtensions

    ''' <summary>Adds a middleware of type T, made with the next middleware and then pArgs.</summary>
    <Extension()>
    Public Function Use(Of T As OwinMiddleware)(pAppBuilder As IAppBuilder, ParamArray pArgs As Object()) As IAppBuilder
      Return AppBuilder.Add(pAppBuilder, Function(pNext) CType(Activator.CreateInstance(GetType(T), New Object() {pNext}.Concat(pArgs).ToArray()), OwinMiddleware))
    End Function

  End Module

End Namespace

Namespace Microsoft.Owin.Hosting

  Public Class StartOptions
    Public ReadOnly Property Urls As IList(Of String) = New List(Of String)
  End Class

  Public Class WebApp

    ''' <summary>Runs the startup, then listens on every URL of pOptions until the result is disposed.</summary>
    Public Shared Function Start(pOptions As StartOptions, pStartup As Action(Of Global.Owin.IAppBuilder)) As IDisposable
      Dim lListener As New HttpListener()
      Dim lAppBuilder As New Global.Owin.AppBuilder()

      ' The wildcard host "+" listens on the host that OWIN_LISTEN_HOST names: this machine only
      ' (localhost) unless it is set, "+" for every address.
      For Each lUrl As String In pOptions.Urls
        lListener.Prefixes.Add(If(lUrl.EndsWith("/"), lUrl, lUrl & "/").Replace("://+", "://" & If(Environment.GetEnvironmentVariable("OWIN_LISTEN_HOST"), "localhost")))
      Next

      lAppBuilder.Properties("System.Net.HttpListener") = lListener
      pStartup(lAppBuilder)

      Return New WebAppHost(lListener, lAppBuilder.Build())
    End Function

    Private Class WebAppHost
      Implements IDisposable

      Private ReadOnly Listener As HttpListener
      Private ReadOnly Pipeline As OwinMiddleware
      Private ReadOnly Listening As Task

      Friend Sub New(pListener As HttpListener, pPipeline As OwinMiddleware)
        Listener = pListener
        Pipeline = pPipeline
        Listener.Start()
        Listening = Task.Run(AddressOf Listen)
      End Sub

      Private Async Function Listen() As Task
        Do While Listener.IsListening
          Dim lContext As HttpListenerContext = Nothing

          Try
            lContext = Await Listener.GetContextAsync()
          Catch lEx As Exception When Not Listener.IsListening
            Exit Do
          Catch lEx As HttpListenerException
            Continue Do
          End Try

          Call Task.Run(Function() Serve(lContext))
        Loop
      End Function

      Private Async Function Serve(pContext As HttpListenerContext) As Task
        Dim lContext As New OwinContext(pContext)

        Try
          Await Pipeline.Invoke(lContext)
        Catch lEx As Exception
          Trace.TraceError(lEx.ToString())
          lContext.Response.StatusCode = 500
          lContext.Response.Body.SetLength(0)
        End Try

        Try
          lContext.Response.Send(lContext.Request.Method <> "HEAD")
        Catch lEx As Exception
          ' The client has gone.
          pContext.Response.Abort()
        End Try
      End Function

      Public Sub Dispose() Implements IDisposable.Dispose
        If Listener.IsListening Then Listener.Stop()
        Listener.Close()
        ' The listening loop ends before the host is gone, so no callback of the listener still
        ' runs when the process exits (Mono's Environment.Exit can hang on one).
        Listening.Wait(TimeSpan.FromSeconds(10))
      End Sub

    End Class

  End Class

End Namespace
