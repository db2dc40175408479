' Publishes this service's operational metrics through the Prometheus .NET client's default
' registry. The constructor creates every counter and gauge, turns off the library's debug metrics
' and sets the values that never change: total physical memory and the version info gauge. The
' Increment methods pass caller values straight into labelled counters. RefreshMachineStats
' samples OS memory, drives, the current process, CPU, the process count, debug mode, repository
' file size and uptime into gauges, so those gauges show whatever the last call wrote. Besides the
' metrics, the only mutable state is RepositoryFileInfo, which is read under
' m_RepositoryFileInfoLock.
Imports Prometheus
Imports QuabeTor.Server.Logging

Namespace Services.Metrics
''' <summary>
''' Exposes metrics to Prometheus using the Prometheus .NET client library
''' </summary>
Friend Class PrometheusMetricsTrackingProvider
  Implements IMetricsTrackingProvider

  ''' <summary>
  ''' Every metric field stays Nothing until the constructor assigns it, so no other member can be
  ''' used before construction finishes.
  ''' </summary>
  Private Counter_mad_qix_call_total As Counter = Nothing
  Private Counter_mad_log_total As Counter = Nothing
  Private Counter_mad_task_total As Counter = Nothing
  Private Counter_mad_action_total As Counter = Nothing
  Private Counter_mad_http_request_total As Counter = Nothing
  Private Counter_mad_http_request_ms_total As Counter = Nothing
  Private Counter_mad_ws_connection_attempt_total As Counter = Nothing
  Private Gauge_mad_memory_bytes As Gauge = Nothing
  Private Gauge_mad_executions As Gauge = Nothing

  Private Gauge_mad_os_memory_bytes As Gauge = Nothing
  Private Gauge_mad_os_drive_bytes As Gauge = Nothing
  Private Gauge_mad_os_processor_count As Gauge = Nothing
  Private Gauge_mad_repository_size_bytes As Gauge = Nothing
  Private Gauge_mad_uptime_seconds As Gauge = Nothing
  Private Gauge_mad_info As Gauge = Nothing
  Private Gauge_mad_is_debug_mode_enabled As Gauge = Nothing
  Private Gauge_cpu_total As Gauge = Nothing
  Private Gauge_mad_process_count As Gauge = Nothing

  Private Counter_mad_image_capture_count As Counter = Nothing
  Private Counter_mad_image_capture_ms_total As Counter = Nothing
  Private Counter_mad_task_total_milliseconds_count As Counter = Nothing
  Private Counter_mad_task_total_cpu_milliseconds_count As Counter = Nothing

  Private Counter_mad_build_table_rows As Counter = Nothing
  Private Counter_mad_build_tables As Counter = Nothing
  Private Counter_mad_db_bytes_operation As Counter = Nothing
  Private Counter_mad_db_operation As Counter = Nothing
  Private Counter_mad_entity_operation As Counter = Nothing
  Private Counter_mad_email_recipient_count As Counter = Nothing
  Private Counter_mad_email_attachment_count As Counter = Nothing
  Private Counter_mad_email_attachment_size As Counter = Nothing
  Private Counter_mad_thread_start_total As Counter = Nothing

  ''' <summary>
  ''' Source of the OS memory figures: total physical memory is read once in the constructor, and
  ''' the virtual and available figures are read on each refresh.
  ''' </summary>
  Private ComputerInfo As Microsoft.VisualBasic.Devices.ComputerInfo = Nothing

  ''' <summary>
  ''' Held while RepositoryFileInfo is refreshed and its Length is read, so two concurrent refreshes
  ''' cannot interleave on the shared FileInfo.
  ''' </summary>
  Private ReadOnly m_RepositoryFileInfoLock As New Object
  Private RepositoryFileInfo As System.IO.FileInfo = Nothing
  ''' <summary>
  ''' Captured when the instance is created, and used as the zero point for mad_uptime_seconds.
  ''' </summary>
  Private ReadOnly StartTime As DateTime = DateTime.Now
  ''' <summary>
  ''' The initializer runs once per instance, so every exception written from RefreshMachineStats
  ''' goes to the same "Monitoring" writer.
  ''' </summary>
  Private ReadOnly Property LogWriter As RawLogWriter = New RawLogWriter("Monitoring")
  ''' <summary>
  ''' Stays Nothing if the performance counter cannot be created; RefreshMachineStats checks for
  ''' that before sampling.
  ''' </summary>
  Private CpuTotal As PerformanceCounter

  ''' <summary>
  ''' Returns a constant True, so none of the "If Not Me.IsEnabled Then Return" guards below ever
  ''' exits early.
  ''' </summary>
  Public ReadOnly Property IsEnabled As Boolean Implements IMetricsTrackingProvider.IsEnabled
    Get
      Return True
    End Get
  End Property

  Public Sub New(pRepositoryFilePath As String)

    ' Only the client's debug metrics are suppressed; the library's other default collectors are
    ' left as they are.
    Prometheus.Metrics.SuppressDefaultMetrics(New SuppressDefaultMetricOptions With
      {
        .SuppressDebugMetrics = True
      })

    ' Creating the counter can throw, for example when the category is unavailable. The exception
    ' is swallowed, breaking into the debugger only when one is attached, and cpu_total is then
    ' never set.
    Try
      ' this will initialize the performance counter on first access
      CpuTotal = New PerformanceCounter("Processor", "% Processor Time", "_Total")
    Catch ex As Exception
      If Debugger.IsAttached Then Debugger.Break()
    End Try

    ComputerInfo = New Microsoft.VisualBasic.Devices.ComputerInfo

    ' The path is not checked here; the file is first touched when RefreshMachineStats calls
    ' Refresh and Length.
    RepositoryFileInfo = New System.IO.FileInfo(pRepositoryFilePath)

    ' The label names given at creation fix the order of values in every later WithLabels call on
    ' that metric.
    Counter_mad_qix_call_total = Prometheus.Metrics.CreateCounter("mad_qix_call_total", "Number of QIX API calls made.", {"method", "status"})

    Counter_mad_log_total = Prometheus.Metrics.CreateCounter("mad_log_total", "Number of log calls made.", {"level"})

    Counter_mad_task_total = Prometheus.Metrics.CreateCounter("mad_task_total", "Number of tasks run.", {"exception"})

    Counter_mad_action_total = Prometheus.Metrics.CreateCounter("mad_action_total", "Number of actions run.", {"type", "exception"})

    ' The response code is the third label, which is why IncrementHttpRequestTotal passes
    ' CStr(pHttpResponseCode) in third position.
    Counter_mad_http_request_total = Prometheus.Metrics.CreateCounter("mad_http_request_total", "Number of HTTP requests run.", {"method", "folder", "code", "request_type"})

    Counter_mad_http_request_ms_total = Prometheus.Metrics.CreateCounter("mad_http_request_ms_total", "Time consumed running HTTP requests.", {"method", "folder"})

    Counter_mad_ws_connection_attempt_total = Prometheus.Metrics.CreateCounter("mad_ws_connection_attempt_total", "Number of websocket connection attempts.", {"attempt", "success"})
    Gauge_mad_memory_bytes = Prometheus.Metrics.CreateGauge("mad_memory_bytes", "The amount of memory in bytes.", {"type"})

    Gauge_mad_executions = Prometheus.Metrics.CreateGauge("mad_executions", "The number of currently running executions.")

    Gauge_mad_os_memory_bytes = Prometheus.Metrics.CreateGauge("mad_os_memory_bytes", "Memory available on OS.", {"type"})

    ' Physical memory does not change while the process runs, so it is set once here, unlike the
    ' other mad_os_memory_bytes labels.
    Gauge_mad_os_memory_bytes.WithLabels("TotalPhysicalMemory").Set(ComputerInfo.TotalPhysicalMemory)


    Gauge_mad_os_drive_bytes = Prometheus.Metrics.CreateGauge("mad_os_drive_bytes", "Available free space on drive.", {"name", "volume_label", "type"})

    Gauge_mad_os_processor_count = Prometheus.Metrics.CreateGauge("mad_os_processor_count", "Processor count.")

    Gauge_mad_repository_size_bytes = Prometheus.Metrics.CreateGauge("mad_repository_size_bytes", "Size of the repository.")
    Gauge_mad_uptime_seconds = Prometheus.Metrics.CreateGauge("mad_uptime_seconds", "Uptime in seconds.")

    Gauge_mad_info = Prometheus.Metrics.CreateGauge("mad_info", "Service info.", {"version"})

    ' Info-style gauge: the value is always 1 and the useful data is the version label.
    Gauge_mad_info.WithLabels(Runtime.RuntimeContext.VersionCaption).Set(1)

    Gauge_mad_is_debug_mode_enabled = Prometheus.Metrics.CreateGauge("mad_is_debug_mode_enabled", "Is debug mode enabled.")
    Gauge_cpu_total = Prometheus.Metrics.CreateGauge("cpu_total", "CPU Total.")

    Gauge_mad_process_count = Prometheus.Metrics.CreateGauge("mad_process_count", "Process count.")

    Counter_mad_image_capture_count = Prometheus.Metrics.CreateCounter("mad_image_capture_count", "Number of image captures run.", {"exception"})

    Counter_mad_image_capture_ms_total = Prometheus.Metrics.CreateCounter("mad_image_capture_ms_total", "Total time spent capturing images.", {"exception"})

    Counter_mad_task_total_milliseconds_count = Prometheus.Metrics.CreateCounter("mad_task_total_milliseconds_count", "Total number of milliseconds taken by tasks.", {"initiator"})

    Counter_mad_task_total_cpu_milliseconds_count = Prometheus.Metrics.CreateCounter("mad_task_total_cpu_milliseconds_count", "Total number of CPU milliseconds taken by tasks.", {"initiator"})

    Counter_mad_build_table_rows = Prometheus.Metrics.CreateCounter("mad_build_table_rows", "Total number of rows used to create data tables from Qlik Sense.", {"data_source", "table_type"})

    Counter_mad_build_tables = Prometheus.Metrics.CreateCounter("mad_build_tables", "Total number of data tables created from Qlik Sense.", {"data_source", "table_type"})


    Counter_mad_db_bytes_operation = Prometheus.Metrics.CreateCounter("mad_db_bytes_operation", "Operation on the Repository which reads or writes bytes.", {"operation"})

    Counter_mad_db_operation = Prometheus.Metrics.CreateCounter("mad_db_operation", "Operation on the Repository.", {"operation", "tables"})

    Counter_mad_entity_operation = Prometheus.Metrics.CreateCounter("mad_entity_operation", "Operation on the Repository.", {"operation", "result"})

    Counter_mad_email_recipient_count = Prometheus.Metrics.CreateCounter("mad_email_recipient_count", "The total number of recipients (to+cc+bcc).", {"attempt", "provider"})

    Counter_mad_email_attachment_count = Prometheus.Metrics.CreateCounter("mad_email_attachment_count", "The number of attachments.", {"attempt", "provider"})

    Counter_mad_email_attachment_size = Prometheus.Metrics.CreateCounter("mad_email_attachment_size", "The combined size of the attachments.", {"attempt", "provider"})

    Counter_mad_thread_start_total = Prometheus.Metrics.CreateCounter("mad_thread_start_total", "The number of threads started.", {"name"})


  End Sub

  ''' <summary>
  ''' pCount is added as-is. The client rejects negative increments, so a negative count does not
  ''' decrease the counter.
  ''' </summary>
  Public Sub IncrementMadBuildDataTableRows(pDataSource As String, pTableType As String, pCount As Integer) Implements IMetricsTrackingProvider.IncrementMadBuildDataTableRows
    If Not Me.IsEnabled Then Return
    Counter_mad_build_table_rows.WithLabels(pDataSource, pTableType).Inc(pCount)
  End Sub

  Public Sub IncrementMadBuildDataTables(pDataSource As String, pTableType As String) Implements IMetricsTrackingProvider.IncrementMadBuildDataTables
    If Not Me.IsEnabled Then Return
    Counter_mad_build_tables.WithLabels(pDataSource, pTableType).Inc()
  End Sub

  Public Sub IncrementQsWsConnectionAttempt(pConnectionAttempt As Integer, pWasSuccessful As Boolean) Implements IMetricsTrackingProvider.IncrementQsWsConnectionAttempt
    If Not Me.IsEnabled Then Return
    ' The Integer and Boolean arguments are converted to label strings, so attempt 3 that
    ' succeeded is counted under "3" and "True".
    Counter_mad_ws_connection_attempt_total.WithLabels(pConnectionAttempt, pWasSuccessful).Inc()
  End Sub

  Public Sub IncrementQixCallsTotal(pMethod As String, pStatus As String) Implements IMetricsTrackingProvider.IncrementQixCallsTotal
    If Not Me.IsEnabled Then Return

    Counter_mad_qix_call_total.WithLabels(pMethod, pStatus).Inc()
  End Sub

  Public Sub IncrementLogTotal(pLevel As String) Implements IMetricsTrackingProvider.IncrementLogTotal
    If Not Me.IsEnabled Then Return
    Counter_mad_log_total.WithLabels(pLevel).Inc()
  End Sub

  Public Sub IncrementActionTotal(pType As String, pResult As String) Implements IMetricsTrackingProvider.IncrementActionTotal
    If Not Me.IsEnabled Then Return
    Counter_mad_action_total.WithLabels(pType, pResult).Inc()
  End Sub
  Public Sub IncrementTaskTotalMilliSeconds(pTaskInitiator As String, pCount As Integer) Implements IMetricsTrackingProvider.IncrementTaskTotalMilliSeconds
    If Not Me.IsEnabled Then Return
    Counter_mad_task_total_milliseconds_count.WithLabels(pTaskInitiator).Inc(pCount)
  End Sub
  Public Sub IncrementTaskTotalCpuMilliSeconds(pTaskInitiator As String, pCount As Integer) Implements IMetricsTrackingProvider.IncrementTaskTotalCpuMilliSeconds
    If Not Me.IsEnabled Then Return
    Counter_mad_task_total_cpu_milliseconds_count.WithLabels(pTaskInitiator).Inc(pCount)
  End Sub
  Public Sub IncrementTaskTotal(pResult As String) Implements IMetricsTrackingProvider.IncrementTaskTotal
    If Not Me.IsEnabled Then Return
    Counter_mad_task_total.WithLabels(pResult).Inc()
  End Sub

  ''' <summary>
  ''' Collapses labels for non-200 responses to limit label variety. A 404 for folder "api" with
  ''' type "json" counts under folder "-" and type "-". A 404 with an empty or Nothing folder ends
  ''' up as "". A 200 keeps the folder as given, with Nothing turned into "".
  ''' </summary>
  Public Sub IncrementHttpRequestTotal(pHttpMethod As String, pFolder As String, pRequestType As String, pHttpResponseCode As Integer, pElapsedMilliseconds As Double) Implements IMetricsTrackingProvider.IncrementHttpRequestTotal
    If Not Me.IsEnabled Then Return
    If Not pHttpResponseCode = 200 Then
      If Not String.IsNullOrEmpty(pFolder) Then
        pFolder = "-"
      End If
      If Not String.IsNullOrEmpty(pRequestType) Then
        pRequestType = "-"
      End If
    End If
    ' Turns Nothing into an empty string so that a Nothing label value never reaches WithLabels.
    If pFolder Is Nothing Then
      pFolder = ""
    End If
    If pRequestType Is Nothing Then
      pRequestType = ""
    End If

    ' The request count is split by code and request type. The elapsed milliseconds on the next
    ' line are split only by method and folder, so time cannot be broken down by status.
    Counter_mad_http_request_total.WithLabels(pHttpMethod, pFolder, CStr(pHttpResponseCode), pRequestType).Inc()
    Counter_mad_http_request_ms_total.WithLabels(pHttpMethod, pFolder).Inc(pElapsedMilliseconds)
  End Sub

  ''' <summary>
  ''' Each call counts one capture and adds its duration under the same result value, so dividing
  ''' ms_total by count gives the average time per result.
  ''' </summary>
  Public Sub IncrementImageCaptureTotalMilliseconds(pResult As String, pMilliseconds As Integer) Implements IMetricsTrackingProvider.IncrementImageCaptureTotalMilliseconds
    If Not Me.IsEnabled Then Return
    Counter_mad_image_capture_count.WithLabels(pResult).Inc()
    Counter_mad_image_capture_ms_total.WithLabels(pResult).Inc(pMilliseconds)
  End Sub

#Region "Repository"
  ''' <summary>
  ''' The three byte methods share one counter and differ only in the operation label: "insert",
  ''' "update" or "read".
  ''' </summary>
  Public Sub IncrementDbBytesInserted(pBytes As Integer) Implements IMetricsTrackingProvider.IncrementDbBytesInserted
    If Not Me.IsEnabled Then Return
    Counter_mad_db_bytes_operation.WithLabels("insert").Inc(pBytes)
  End Sub
  Public Sub IncrementDbBytesUpdated(pBytes As Integer) Implements IMetricsTrackingProvider.IncrementDbBytesUpdated
    If Not Me.IsEnabled Then Return
    Counter_mad_db_bytes_operation.WithLabels("update").Inc(pBytes)
  End Sub
  Public Sub IncrementDbBytesRead(pBytes As Integer) Implements IMetricsTrackingProvider.IncrementDbBytesRead
    If Not Me.IsEnabled Then Return
    Counter_mad_db_bytes_operation.WithLabels("read").Inc(pBytes)
  End Sub
  ''' <summary>
  ''' Insert passes a single table name, while the other operations pass a tables identifier; all of
  ''' them fill the same "tables" label.
  ''' </summary>
  Public Sub IncrementDbInsertOperation(pTable As String) Implements IMetricsTrackingProvider.IncrementDbInsertOperation
    If Not Me.IsEnabled Then Return
    Counter_mad_db_operation.WithLabels("insert", pTable).Inc()
  End Sub
  Public Sub IncrementDbSelectOperation(pTablesIdentifier As String) Implements IMetricsTrackingProvider.IncrementDbSelectOperation
    If Not Me.IsEnabled Then Return
    Counter_mad_db_operation.WithLabels("select", pTablesIdentifier).Inc()
  End Sub
  Public Sub IncrementDbUpdateOperation(pTablesIdentifier As String) Implements IMetricsTrackingProvider.IncrementDbUpdateOperation
    If Not Me.IsEnabled Then Return
    Counter_mad_db_operation.WithLabels("update", pTablesIdentifier).Inc()
  End Sub
  Public Sub IncrementDbDeleteOperation(pTablesIdentifier As String) Implements IMetricsTrackingProvider.IncrementDbDeleteOperation
    If Not Me.IsEnabled Then Return
    Counter_mad_db_operation.WithLabels("delete", pTablesIdentifier).Inc()
  End Sub
  Public Sub IncrementEntityOperation(pOperation As String, pResult As String) Implements IMetricsTrackingProvider.IncrementEntityOperation
    If Not Me.IsEnabled Then Return
    Counter_mad_entity_operation.WithLabels(pOperation, pResult).Inc()
  End Sub

  ''' <summary>
  ''' Overwrites the gauge rather than adding to it, so the caller must pass the current absolute
  ''' number of executions.
  ''' </summary>
  Public Sub SetExecutions(pVal As Double) Implements IMetricsTrackingProvider.SetExecutions
    If Not Me.IsEnabled Then Return

    Gauge_mad_executions.Set(pVal)
  End Sub

  ''' <summary>
  ''' One call records one send attempt. The recipient count, attachment count and attachment bytes
  ''' are each added under the same attempt number and provider labels.
  ''' </summary>
  Public Sub IncrementEmailSentMetrics(pAttemptNumber As Short, pProvider As String, pRecipientCount As Integer, pAttachmentCount As Integer, pAttachmentBytes As Long) Implements IMetricsTrackingProvider.IncrementEmailSentMetrics
    If Not Me.IsEnabled Then Return

    Counter_mad_email_recipient_count.WithLabels(pAttemptNumber, pProvider).Inc(pRecipientCount)

    Counter_mad_email_attachment_count.WithLabels(pAttemptNumber, pProvider).Inc(pAttachmentCount)

    Counter_mad_email_attachment_size.WithLabels(pAttemptNumber, pProvider).Inc(pAttachmentBytes)
  End Sub

#End Region

  ''' <summary>
  ''' Pulls a fresh snapshot into every gauge that changes over time. Memory and drive failures are
  ''' contained, and CPU is skipped when its counter is missing. Failures in the process reads or
  ''' the repository file are not caught here and reach the caller.
  ''' </summary>
  Public Sub RefreshMachineStats() Implements IMetricsTrackingProvider.RefreshMachineStats
    Dim lProcess As Process = Nothing
    If Not Me.IsEnabled Then Return

    Try
      ' These three reads can fail independently of the rest of the refresh, so they share their
      ' own Try block.
      Gauge_mad_os_memory_bytes.WithLabels("TotalVirtualMemory").Set(ComputerInfo.TotalVirtualMemory)
      Gauge_mad_os_memory_bytes.WithLabels("AvailablePhysicalMemory").Set(ComputerInfo.AvailablePhysicalMemory)
      Gauge_mad_os_memory_bytes.WithLabels("AvailableVirtualMemory").Set(ComputerInfo.AvailableVirtualMemory)
    Catch ex As Exception
      LogWriter.WriteDebugException("Error obtaining ComputerInfo memory stats. Will ignore and unpublish these stats until next successful extraction.", ex)
      ' Unpublishing removes these series from scrapes until the next successful Set, so a stale
      ' value is not exported after a failed read.
      Gauge_mad_os_memory_bytes.WithLabels("TotalVirtualMemory").Unpublish()
      Gauge_mad_os_memory_bytes.WithLabels("AvailablePhysicalMemory").Unpublish()
      Gauge_mad_os_memory_bytes.WithLabels("AvailableVirtualMemory").Unpublish()
    End Try

    ' Set on every refresh rather than once, as a plain read of Environment.ProcessorCount.
    Gauge_mad_os_processor_count.Set(Environment.ProcessorCount)

    For Each lDrive As System.IO.DriveInfo In System.IO.DriveInfo.GetDrives
      ' Network drives are skipped. Each local drive gets its own Try, so a drive that is not
      ' ready does not stop the loop. If a later read in the block throws, the earlier gauges for
      ' that drive keep their new values.
      If Not lDrive.DriveType = System.IO.DriveType.Network Then
        Try ' gives error for .CD drive with no CD in it
          Gauge_mad_os_drive_bytes.WithLabels(lDrive.Name, lDrive.VolumeLabel, "AvailableFreeSpace").Set(lDrive.AvailableFreeSpace)
          Gauge_mad_os_drive_bytes.WithLabels(lDrive.Name, lDrive.VolumeLabel, "TotalSize").Set(lDrive.TotalSize)
          Gauge_mad_os_drive_bytes.WithLabels(lDrive.Name, lDrive.VolumeLabel, "TotalFreeSpace").Set(lDrive.TotalFreeSpace)
        Catch ex As Exception
          ' ignore
        End Try
      End If
    Next

    ' Takes a snapshot of the current process; all six sizes come from this single object, which
    ' is disposed after the reads.
    lProcess = Process.GetCurrentProcess()

    Gauge_mad_memory_bytes.WithLabels("PrivateMemorySize").Set(lProcess.PrivateMemorySize64)
    Gauge_mad_memory_bytes.WithLabels("VirtualMemorySize").Set(lProcess.VirtualMemorySize64)
    Gauge_mad_memory_bytes.WithLabels("WorkingSet").Set(lProcess.WorkingSet64)
    Gauge_mad_memory_bytes.WithLabels("NonpagedSystemMemorySize").Set(lProcess.NonpagedSystemMemorySize64)
    Gauge_mad_memory_bytes.WithLabels("PagedMemorySize").Set(lProcess.PagedMemorySize64)
    Gauge_mad_memory_bytes.WithLabels("PagedSystemMemorySize").Set(lProcess.PagedSystemMemorySize64)
    lProcess.Dispose()

    If CpuTotal IsNot Nothing Then
      ' Percentage rounded to two decimals. The first NextValue after the counter is created
      ' returns 0, and later calls report usage since the previous call.
      Gauge_cpu_total.Set(Math.Round(CpuTotal.NextValue(), 2))
    End If
    Try
      ' If listing processes fails, the gauge keeps its previous value.
      Gauge_mad_process_count.Set(Process.GetProcesses().Count())
    Catch ex As Exception
      If Debugger.IsAttached Then Debugger.Break()
    End Try

    ' Exported as 1 or 0 so that the setting can be graphed and alerted on like any numeric
    ' series.
    If Runtime.RuntimeContext.IsDebugModeEnabled Then
      Gauge_mad_is_debug_mode_enabled.Set(1)
    Else
      Gauge_mad_is_debug_mode_enabled.Set(0)
    End If

    SyncLock m_RepositoryFileInfoLock
      ' FileInfo caches file attributes, so Refresh is needed for Length to reflect the file's
      ' current size.
      RepositoryFileInfo.Refresh()
      Gauge_mad_repository_size_bytes.Set(RepositoryFileInfo.Length)

      ' Convert.ToInt32 rounds to the nearest whole second, taking the even value on ties: 90.5 s
      ' gives 90 and 91.5 s gives 92.
      Gauge_mad_uptime_seconds.Set(Convert.ToInt32((DateTime.Now - StartTime).TotalSeconds))
    End SyncLock
  End Sub

  ''' <summary>
  ''' Each call counts one thread start under the given name, so every distinct name creates its own
  ''' series.
  ''' </summary>
  Public Sub IncrementThreadStart(pName As String) Implements IMetricsTrackingProvider.IncrementThreadStart
    If Not Me.IsEnabled Then Return
    Counter_mad_thread_start_total.WithLabels(pName).Inc()
  End Sub

End Class
End Namespace
