' Writes task-execution events as one JSON object per line, through a RawLogWriterV2, into a daily
' .ndjson file in the EnhancedTaskExecutionLogger subdirectory of Logs. Every Write overload ends
' in the four-argument form, which does nothing unless its feature flag is on. Payloads are
' therefore passed as lambdas and built only when they will be logged.
' RunActionWithEnhancedLogging brackets an action with a starting entry and then a completed or
' errored entry that carries the elapsed time. The shared Instance does not gather process memory
' figures.
Imports QuabeTor.Server.Runtime
Imports Newtonsoft.Json

Namespace Logging

  Friend Class EnhancedTaskExecutionLogger
    Friend Shared ReadOnly Instance As New EnhancedTaskExecutionLogger(RawLogWriterV2.Create(pLogIdentifier:="EnhancedTaskExecutionLogger",
                                                                                              pSubDirectory:="EnhancedTaskExecutionLogger",
                                                                                              pLogFileExtension:="ndjson"),
                                                                      False)


    Private _LogWriter As RawLogWriterV2
    Private _GatherProcessStats As Boolean

    Friend Sub New(pRawLogWriterV2 As RawLogWriterV2, pGatherProcessStats As Boolean)
      _LogWriter = pRawLogWriterV2
      _GatherProcessStats = pGatherProcessStats
    End Sub

    Private ReadOnly Property LogWriter As RawLogWriterV2
      Get
        Return _LogWriter
      End Get
    End Property

    Private ReadOnly Property GatherProcessStats As Boolean
      Get
        Return _GatherProcessStats
      End Get
    End Property

    Friend Sub RunActionWithEnhancedLogging(pAction As Persistency.Entities.Action, pRunningIn As String)
      ' Local time is consistent here because Write measures the duration against Date.Now as
      ' well.
      Dim tActionStartDateTime = Date.Now

      Try
        ' The starting entry is written without a start time, so its Duration is -1.
        Write("ActionStarting", Function() New With {.ActionRunningIn = pRunningIn, .ActionType = pAction.TypeName, .ActionId = pAction.Id})
        pAction.Execute()

        Write("ActionCompleted", tActionStartDateTime, Function() New With {.ActionRunningIn = pRunningIn, .ActionType = pAction.TypeName, .ActionId = pAction.Id})
      Catch ex As Exception
        ' The exception text is logged and then rethrown with Throw, which keeps the original
        ' stack trace for the caller.
        Write("ActionErrored", tActionStartDateTime, Function() New With {.ActionRunningIn = pRunningIn, .ActionType = pAction.TypeName, .ActionId = pAction.Id, .Exception = ex.ToString()})

        Throw
      End Try
    End Sub

    Friend Sub Write(pCategory As String, pGetJson As Func(Of Object))
      ' Passing Nothing as the start date gives Date.MinValue, which Write treats as having no
      ' duration.
      Write(FeatureFlags.FeatureFlagService.Instance.EnhancedTaskExecutionLogging, pCategory, Nothing, pGetJson)
    End Sub

    Friend Sub Write(pCategory As String, pStart As Date, pGetJson As Func(Of Object))
      Write(FeatureFlags.FeatureFlagService.Instance.EnhancedTaskExecutionLogging, pCategory, pStart, pGetJson)
    End Sub

    ''' <summary>
    ''' Callers can gate on their own flag here; the two shorter overloads pass the enhanced task
    ''' execution flag as read at call time.
    ''' </summary>
    Friend Sub Write(pFeatureFlag As Boolean, pCategory As String, pStart As Date, pGetJson As Func(Of Object))
      If pFeatureFlag = False Then
        Return
      End If

      Dim tDurationMs = -1
      If pStart <> Nothing Then
        ' Rounded to whole milliseconds, e.g. 1234.6 ms becomes 1235.
        tDurationMs = CInt((Date.Now - pStart).TotalMilliseconds)
      End If

      Try
        Dim tEntry As Object
        Try
          ' A payload lambda that throws still produces an entry, with the exception text as its
          ' Data value.
          tEntry = pGetJson.Invoke()
        Catch ex As Exception
          tEntry = $"Error: {ex.ToString()}"
        End Try

        If GatherProcessStats Then
          Dim tProcess = Process.GetCurrentProcess()
          ' The memory figures are whole mebibytes by integer division, e.g. a working set of
          ' 157,286,400 bytes is logged as 150.
          Dim tJson = JsonConvert.SerializeObject(New With {
            Key .UtcTime = Date.UtcNow,
            Key .Type = pCategory,
            Key .Duration = tDurationMs,
            Key .ThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId,
            Key .ThreadName = System.Threading.Thread.CurrentThread.Name,
            Key .UnixTimeMs = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(),
            Key .Data = tEntry,
            Key .TaskGuid = Persistency.Entities.Task.TaskGuid,
            Key .WorkingSet64 = tProcess.WorkingSet64 \ 1024 \ 1024,
            Key .PrivateMemorySize64 = tProcess.PrivateMemorySize64 \ 1024 \ 1024
        })

          LogWriter.Write(tJson)
        Else
          Dim tJson = JsonConvert.SerializeObject(New With {
            Key .UtcTime = Date.UtcNow,
            Key .Type = pCategory,
            Key .Duration = tDurationMs,
            Key .ThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId,
            Key .ThreadName = System.Threading.Thread.CurrentThread.Name,
            Key .UnixTimeMs = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(),
            Key .Data = tEntry,
            Key .TaskGuid = Persistency.Entities.Task.TaskGuid
        })

          LogWriter.Write(tJson)
        End If


      Catch ex As Exception
        ' A failure while serializing or queueing is reported as a separate "Error" entry with the
        ' writer's current queue length. If that also fails, it is swallowed, so these logging
        ' errors do not propagate to the code being logged.
        If Debugger.IsAttached Then Debugger.Break()

        Try
          Dim tJson = JsonConvert.SerializeObject(New With {
            Key .UtcTime = Date.UtcNow,
            Key .Type = "Error",
            Key .ThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId,
            Key .ThreadName = System.Threading.Thread.CurrentThread.Name,
            Key .UnixTimeMs = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(),
            Key .Exception = ex.ToString(),
            Key .Queue = LogWriter.QueueSize
          })

          LogWriter.Write(tJson)
        Catch ex2 As Exception
          If Debugger.IsAttached Then Debugger.Break()
        End Try
      End Try
    End Sub
  End Class

End Namespace
