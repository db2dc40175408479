Imports System.ServiceProcess
Imports System.Threading

Namespace Runtime

  ''' <summary>
  ''' The start of the server. From a console it runs as an application on the root folder given
  ''' as the first argument (default: the program's folder) until Ctrl+C or the input line "stop";
  ''' started by a service host (mono-service here), it runs as the service.
  ''' </summary>
  Friend Module Program

    Friend Sub Main(pArguments As String())
      Dim lRootDirectoryPath As String = GetRootDirectoryPath(pArguments)

      If IsStartedByServiceHost() Then
        ServiceBase.Run(New ServerService(lRootDirectoryPath) With {.ServiceName = GetServiceName()})
        Return
      End If

      Dim lStopped As New ManualResetEvent(False)
      AddHandler Console.CancelKeyPress, Sub(pSender, pEventArgs)
                                           pEventArgs.Cancel = True
                                           lStopped.Set()
                                         End Sub
      ' Without a terminal (Mono) Ctrl+C does not arrive, so the line "stop" on the input stops
      ' the server as well; the end of the input does not.
      Dim lInputReader As New Thread(Sub()
                                       Try
                                         Do
                                           Dim lLine As String = Console.In.ReadLine()
                                           If lLine Is Nothing Then Exit Do
                                           If String.Equals(lLine.Trim(), "stop", StringComparison.OrdinalIgnoreCase) Then
                                             lStopped.Set()
                                             Exit Do
                                           End If
                                         Loop
                                       Catch
                                       End Try
                                     End Sub) With {.IsBackground = True}
      RuntimeContext.StartRuntime(RuntimeType.Application, lRootDirectoryPath)
      lInputReader.Start()
      Console.WriteLine("The server runs on '" & lRootDirectoryPath & "'. Press Ctrl+C or enter 'stop' to stop it.")
      lStopped.WaitOne()
      RuntimeContext.StopRuntime()
    End Sub

    Friend Function GetRootDirectoryPath(pArguments As String()) As String
      Dim lPath As String = If(pArguments IsNot Nothing AndAlso pArguments.Length > 0, pArguments(0), AppDomain.CurrentDomain.BaseDirectory)
      lPath = System.IO.Path.GetFullPath(lPath).TrimEnd(System.IO.Path.DirectorySeparatorChar)
      System.IO.Directory.CreateDirectory(lPath)
      Return lPath
    End Function

    ''' <summary>
    ''' On Windows the service manager starts the program itself, without a desktop. Elsewhere the
    ''' service host (mono-service) loads the program into its own process, whose first command
    ''' line argument is the host.
    ''' </summary>
    Friend Function IsStartedByServiceHost() As Boolean
      If System.IO.Path.DirectorySeparatorChar = "\"c Then Return Not Environment.UserInteractive
      Dim lArguments = Environment.GetCommandLineArgs()
      Return lArguments.Length > 0 AndAlso lArguments(0).EndsWith("mono-service.exe", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The service host finds the service by the name it was given (mono-service -n:NAME); without
    ''' one, the service is named after the program.
    ''' </summary>
    Friend Function GetServiceName() As String
      For Each lArgument In Environment.GetCommandLineArgs()
        If lArgument.StartsWith("-n:", StringComparison.Ordinal) AndAlso lArgument.Length > 3 Then Return lArgument.Substring(3)
      Next
      Return GetType(Program).Assembly.GetName().Name
    End Function

  End Module

  ''' <summary>
  ''' The server as a service: started on its own thread, stopped through the runtime. The
  ''' service host gives it its name.
  ''' </summary>
  Friend Class ServerService
    Inherits ServiceBase

    Private ReadOnly Property RootDirectoryPath As String

    Friend Sub New(pRootDirectoryPath As String)
      Me.RootDirectoryPath = pRootDirectoryPath
    End Sub

    Protected Overrides Sub OnStart(pArguments As String())
      RuntimeContext.StartRuntimeAsync(RuntimeType.Service, Me.RootDirectoryPath)
    End Sub

    Protected Overrides Sub OnStop()
      RuntimeContext.StopRuntime()
    End Sub

  End Class

End Namespace
