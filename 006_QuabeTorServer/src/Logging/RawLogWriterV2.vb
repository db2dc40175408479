' Buffers log lines from any thread and writes them to disk on one background thread. Write only
' enqueues and signals. ProcessLogQueue drains the queue and appends each line to a file named
' from the identifier and the current date, opening a new file when the date changes and flushing
' after each drained batch. Dispose stops new writes, wakes the thread and waits until it has
' written what was queued. Once the background thread fails, writing stops for good and later
' messages are dropped.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.IO
Imports QuabeTor.Server.Runtime

Namespace Logging

  Public Class RawLogWriterV2
    Implements IDisposable

    Private ReadOnly LogQueue As New ConcurrentQueue(Of String)
    ''' <summary>
    ''' One Set wakes the worker once, and several Sets before it wakes collapse into one; nothing
    ''' is lost because the worker drains the whole queue each time it wakes.
    ''' </summary>
    Private ReadOnly LogSignal As New AutoResetEvent(False)
    Private ReadOnly LogThread As Thread
    ''' <summary>
    ''' Cleared by Dispose or when the worker fails; from then on Write drops messages.
    ''' </summary>
    Private IsRunning As Boolean = True

    Private ReadOnly LogDirectory As String
    Private ReadOnly LogIdentifier As String
    Private ReadOnly LogFileExtension As String
    ''' <summary>
    ''' Supplies the date that selects the log file; Create passes Date.Today, the local calendar
    ''' date.
    ''' </summary>
    Private ReadOnly DateProvider As Func(Of Date) = Nothing

    Private ReadOnly LogWriter As RawLogWriter = Nothing

    Public ReadOnly Property QueueSize As Integer
      Get
        Return LogQueue.Count
      End Get
    End Property

    ''' <summary>
    ''' Files go to Logs/&lt;pSubDirectory&gt; under the runtime root directory, one per day.
    ''' </summary>
    Public Shared Function Create(pLogIdentifier As String, pSubDirectory As String, pLogFileExtension As String)
      Return New RawLogWriterV2(Path.Combine(RuntimeContext.RootDirectoryPath, "Logs", pSubDirectory),
                              pLogIdentifier,
                              pLogFileExtension,
                              Function() Date.Today)
    End Function


    Public Sub New(pLogDirectory As String, pLogIdentifier As String, pLogFileExtension As String, pDateProvider As Func(Of Date))
      LogDirectory = pLogDirectory
      LogIdentifier = pLogIdentifier
      LogFileExtension = pLogFileExtension
      DateProvider = pDateProvider

      LogWriter = New RawLogWriter(LogIdentifier)

      ' As a background thread, the worker does not keep the process alive at shutdown.
      LogThread = New Thread(AddressOf ProcessLogQueue) With {.IsBackground = True, .Name = LogIdentifier}
      LogThread.Start()

      Services.Metrics.Monitoring.Instance.IncrementThreadStart($"RawLogWriterV2")
    End Sub

    Public Sub Write(pMessage As String)
      If (IsRunning) Then
        LogQueue.Enqueue(pMessage)
        LogSignal.Set()
      End If
    End Sub

    Private Function GetStreamWriter(pDate As Date) As StreamWriter
      ' For example, identifier Tasks and extension ndjson give Tasks-yyyy-MM-dd.ndjson with the
      ' supplied date filled in.
      Dim tFilename = Path.Combine(LogDirectory, $"{LogIdentifier}-{pDate.ToString("yyyy-MM-dd")}.{LogFileExtension}")

      If (Not Directory.Exists(LogDirectory)) Then
        Directory.CreateDirectory(LogDirectory)
      End If

      ' Opened in append mode, so reopening on the same day continues the existing file.
      Dim tStreamWriter = New StreamWriter(tFilename, True)
      LogWriter.WriteDebug($"New StreamWriter created for '{tFilename}'")

      Return tStreamWriter
    End Function

    Private Sub ProcessLogQueue()
      Try
        Dim tLastWriteDate = DateProvider.Invoke()
        Dim tStreamWriter As StreamWriter = Nothing
        Try
          Dim tMessage As String = String.Empty
          Dim tWroteMessage As Boolean = False

          Do
            tWroteMessage = False

            Do While LogQueue.TryDequeue(tMessage)
              Dim tCurrentDate = DateProvider.Invoke()
              ' The file is opened at the first message, so a writer that never logs creates no
              ' file.
              If (tStreamWriter Is Nothing) Then
                LogWriter.WriteDebug("Creating first StreamWriter.")
                tStreamWriter = GetStreamWriter(tCurrentDate)
                tLastWriteDate = tCurrentDate
              ElseIf tCurrentDate <> tLastWriteDate Then
                LogWriter.WriteDebug("Day has changed, creating new StreamWriter.")
                tStreamWriter.Flush()
                tStreamWriter.Dispose()
                tStreamWriter = GetStreamWriter(tCurrentDate)
                tLastWriteDate = tCurrentDate
              End If

              tStreamWriter.WriteLine(tMessage)
              tWroteMessage = True
            Loop

            ' Flushed once per drained batch rather than once per line.
            If tWroteMessage Then
              tStreamWriter.Flush()
            End If

            ' The queue must also be empty, so messages enqueued before Dispose are still written
            ' before the thread ends.
            If (IsRunning = False AndAlso LogQueue.IsEmpty) Then Exit Do

            ' The 100 ms timeout lets the loop notice IsRunning turning False even when no signal
            ' arrives.
            LogSignal.WaitOne(100)
          Loop


        Catch ex As Exception
          If Debugger.IsAttached Then Debugger.Break()
          LogWriter.WriteException(ex, $"Error in {NameOf(ProcessLogQueue)}. This logger will stop generating output.")
        Finally
          ' Stops later Write calls from queueing messages that no thread would write.
          IsRunning = False
          If tStreamWriter IsNot Nothing Then tStreamWriter.Dispose()
        End Try
      Catch ex As Exception
        If Debugger.IsAttached Then Debugger.Break()
        IsRunning = False
        LogWriter.WriteException(ex, $"Error in {NameOf(ProcessLogQueue)}.")
      End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      IsRunning = False
      LogSignal.Set()
      ' Join waits for the final drain, so the signal is disposed only after the worker has exited
      ' and can no longer be waiting on it.
      LogThread.Join()
      LogSignal.Dispose()
    End Sub
  End Class

End Namespace
