' Exposes server metrics in the Prometheus text format behind an access key, and holds the
' process-wide metrics tracker. Monitoring keeps one shared IMetricsTrackingProvider, which is a
' no-op NullMetricsTrackingProvider until SetTrackingProvider replaces it. On each request,
' MetricsService checks the key and pushes the current execution count and machine stats into that
' provider. It then exports the default Prometheus registry into memory and returns either the
' whole export or only the lines whose metric names use the mad_ or process_ prefixes.
Imports System.Text.RegularExpressions
Imports QuabeTor.Server.Http

Namespace Services.Metrics
  Friend Class Monitoring
    ''' <summary>
    ''' Starts as the no-op provider, so calls through Instance do nothing instead of failing on
    ''' Nothing until SetTrackingProvider runs.
    ''' </summary>
    Private Shared Property m_Instance As IMetricsTrackingProvider = New NullMetricsTrackingProvider()

    Friend Shared ReadOnly Property Instance As IMetricsTrackingProvider
      Get
        Return m_Instance
      End Get
    End Property

    ''' <summary>
    ''' Every later call through Instance goes to the provider set here, including the calls
    ''' GetResponse makes before each export.
    ''' </summary>
    Public Shared Sub SetTrackingProvider(pMetricsTrackingProvider As IMetricsTrackingProvider)
      m_Instance = pMetricsTrackingProvider
    End Sub
  End Class

  <Service("Metrics Service", False, True, HttpAuthenticationMethod.None)>
  Friend Class MetricsService
    Inherits Service

    Private _AllowsCors As Boolean = False

    Friend Overrides ReadOnly Property AllowsCors As Boolean
      Get
        Return Me._AllowsCors
      End Get
    End Property

    ''' <summary>
    ''' Every user passes this check; access to the metrics is controlled instead by the AccessKey
    ''' parameter in GetResponse.
    ''' </summary>
    Friend Overrides Function PerformAuthorization(pUser As Persistency.Entities.User) As Boolean
      Return True
    End Function

    ''' <summary>
    ''' Determines whether a metric line should be included based on supported naming conventions
    ''' </summary>
    Private Shared Function IncludeMetricLine(pLine As String) As Boolean
      'Supported:
      'mad_* - MAD metricrs
      'process_* - Prometheus BCL metrics
      Dim lSupportedPrefixes() As String = {"mad_", "process_"}

      ' A line passes if any prefix appears at its start or right after a space. For
      ' "mad_tasks_total 3", (?:^| )mad_ matches at the start. For "# TYPE
      ' process_cpu_seconds_total counter", the process_ pattern matches after a space, so HELP
      ' and TYPE lines of kept metrics survive too. For "dotnet_collection_count_total 2" or an
      ' empty line, neither pattern matches, so the line is dropped.
      For Each lPrefix As String In lSupportedPrefixes
        ' Create a regex pattern that matches the prefix at the start of the line or after a space
        Dim lPattern As String = $"(?:^| ){Regex.Escape(lPrefix)}"

        If Regex.IsMatch(pLine, lPattern) Then
          Return True ' Found a match, no need to check further
        End If
      Next

      Return False
    End Function

    ''' <summary>
    ''' A missing AccessKey parameter, or one with a different value, ends the request with
    ''' NotAuthorized before any metric is touched. The filter parameter falls back to whitelist
    ''' when absent.
    ''' </summary>
    Friend Overrides Function GetResponse(pRequest As HttpRequest) As HttpResponse
      Dim lHttpResponse As HttpResponse = Nothing
      Dim lFilter As String = "whitelist"

      If pRequest.Parameters.ContainsKey("AccessKey") = False Then
        Throw New HttpException(HttpExceptionReason.NotAuthorized)
      ElseIf pRequest.Parameters("AccessKey") <> "<METRICS_ACCESS_KEY>" Then
        Throw New HttpException(HttpExceptionReason.NotAuthorized)
      End If

      If pRequest.Parameters.ContainsKey("filter") = True Then
        lFilter = pRequest.Parameters("filter")
      End If

      'Load metrics for status info when fast executor is NOT enabled.
      If FeatureFlags.FeatureFlagService.Instance.EnableFastExecutorStatusCalculation = True Then
        Monitoring.Instance.SetExecutions(Runtime.RuntimeContext.ExecutionEngine.GetExecutorCount)
      Else
        Monitoring.Instance.SetExecutions(Runtime.RuntimeContext.ExecutionEngine.GetStatus.DutyStatuses.Count)
      End If


      'Refresh metrics
      Monitoring.Instance.RefreshMachineStats()

      Using lMemoryStream As New System.IO.MemoryStream

        'Write metrics from the server services
        Prometheus.Metrics.DefaultRegistry.CollectAndExportAsTextAsync(lMemoryStream).Wait()
        ' The export above is waited on synchronously, so the request thread blocks until the
        ' whole registry is written. Rewinding the stream lets the reader in the whitelist case
        ' start at the first byte.
        lMemoryStream.Position = 0

        Using lStreamReader As New System.IO.StreamReader(lMemoryStream)

          'Filter lines based on the (custom) metric naming conventions:
          Select Case lFilter
            Case "all"
              ' ToArray copies the whole buffer regardless of Position, so the full export is
              ' returned unfiltered.
              lHttpResponse = HttpResponse.FromData(lMemoryStream.ToArray)
              lHttpResponse.ContentType = "text/plain"
            Case "whitelist"

              ' Splits on line feeds only. The empty string after the final newline matches no
              ' prefix and is dropped, so the joined result carries no trailing newline.
              Dim lLines As IEnumerable(Of String) = lStreamReader.ReadToEnd.Split(ControlChars.Lf)
              Dim lWhitelistedLines As IEnumerable(Of String) = lLines.Where(Function(pLine As String) IncludeMetricLine(pLine))

              lHttpResponse = HttpResponse.FromText(String.Join(ControlChars.Lf, lWhitelistedLines))

            Case Else
              ' Any filter value other than all or whitelist ends the request with a general
              ' Exception rather than an HttpException.
              Throw New Exception($"Unsuppored {NameOf(lFilter)} '{lFilter}'")
          End Select

          lHttpResponse.ContentType = "text/plain"

        End Using
      End Using

      Return lHttpResponse
    End Function

  End Class

  ''' <summary>
  ''' Accepts every tracking call, records nothing and reports IsEnabled as False; Monitoring uses
  ''' it as the default provider.
  ''' </summary>
  Public Class NullMetricsTrackingProvider
    Implements IMetricsTrackingProvider

    Public ReadOnly Property IsEnabled As Boolean Implements IMetricsTrackingProvider.IsEnabled
      Get
        Return False
      End Get
    End Property

    Public Sub IncrementMadBuildDataTableRows(pDataSource As String, pTableType As String, pCount As Integer) Implements IMetricsTrackingProvider.IncrementMadBuildDataTableRows
    End Sub

    Public Sub IncrementMadBuildDataTables(pDataSource As String, pTableType As String) Implements IMetricsTrackingProvider.IncrementMadBuildDataTables
    End Sub

    Public Sub IncrementQsWsConnectionAttempt(pConnectionAttempt As Integer, pWasSuccessful As Boolean) Implements IMetricsTrackingProvider.IncrementQsWsConnectionAttempt
    End Sub

    Public Sub IncrementQixCallsTotal(pMethod As String, pStatus As String) Implements IMetricsTrackingProvider.IncrementQixCallsTotal
    End Sub

    Public Sub IncrementLogTotal(pLevel As String) Implements IMetricsTrackingProvider.IncrementLogTotal
    End Sub

    Public Sub IncrementActionTotal(pType As String, pResult As String) Implements IMetricsTrackingProvider.IncrementActionTotal
    End Sub

    Public Sub IncrementTaskTotalMilliSeconds(pTaskInitiator As String, pCount As Integer) Implements IMetricsTrackingProvider.IncrementTaskTotalMilliSeconds
    End Sub

    Public Sub IncrementTaskTotalCpuMilliSeconds(pTaskInitiator As String, pCount As Integer) Implements IMetricsTrackingProvider.IncrementTaskTotalCpuMilliSeconds
    End Sub

    Public Sub IncrementTaskTotal(pResult As String) Implements IMetricsTrackingProvider.IncrementTaskTotal
    End Sub

    Public Sub IncrementHttpRequestTotal(pHttpMethod As String, pFolder As String, pRequestType As String, pHttpResponseCode As Integer, pElapsedMilliseconds As Double) Implements IMetricsTrackingProvider.IncrementHttpRequestTotal
    End Sub

    Public Sub IncrementImageCaptureTotalMilliseconds(pResult As String, pMilliseconds As Integer) Implements IMetricsTrackingProvider.IncrementImageCaptureTotalMilliseconds
    End Sub

    ''' <summary>
    ''' GetResponse calls this on every metrics request, so with this provider the execution count
    ''' is computed and then discarded.
    ''' </summary>
    Public Sub SetExecutions(pVal As Double) Implements IMetricsTrackingProvider.SetExecutions
    End Sub

    Public Sub RefreshMachineStats() Implements IMetricsTrackingProvider.RefreshMachineStats
    End Sub

    Public Sub IncrementDbBytesInserted(pBytes As Integer) Implements IMetricsTrackingProvider.IncrementDbBytesInserted
    End Sub

    Public Sub IncrementDbBytesUpdated(pBytes As Integer) Implements IMetricsTrackingProvider.IncrementDbBytesUpdated
    End Sub

    Public Sub IncrementDbBytesRead(pBytes As Integer) Implements IMetricsTrackingProvider.IncrementDbBytesRead
    End Sub

    Public Sub IncrementDbInsertOperation(pTable As String) Implements IMetricsTrackingProvider.IncrementDbInsertOperation
    End Sub

    Public Sub IncrementDbSelectOperation(pTablesIdentifier As String) Implements IMetricsTrackingProvider.IncrementDbSelectOperation
    End Sub

    Public Sub IncrementDbUpdateOperation(pTablesIdentifier As String) Implements IMetricsTrackingProvider.IncrementDbUpdateOperation
    End Sub

    Public Sub IncrementDbDeleteOperation(pTablesIdentifier As String) Implements IMetricsTrackingProvider.IncrementDbDeleteOperation
    End Sub

    Public Sub IncrementEntityOperation(pOperation As String, pResult As String) Implements IMetricsTrackingProvider.IncrementEntityOperation
    End Sub

    Public Sub IncrementEmailSentMetrics(pAttemptNumber As Short, pProvider As String, pRecipientCount As Integer, pAttachmentCount As Integer, pAttachmentBytes As Long) Implements IMetricsTrackingProvider.IncrementEmailSentMetrics
    End Sub

    Public Sub IncrementThreadStart(pName As String) Implements IMetricsTrackingProvider.IncrementThreadStart
    End Sub
  End Class
End Namespace
