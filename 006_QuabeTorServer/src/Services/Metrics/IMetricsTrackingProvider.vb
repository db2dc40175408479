' Contract for a metrics sink that the server reports counters, durations and gauges to. IsEnabled
' reports whether tracking is on. The Increment members add to counters labelled by string
' dimensions such as datasource, method, status, result or table, and some carry an amount such as
' a count, milliseconds or bytes.
Namespace Services.Metrics
Public Interface IMetricsTrackingProvider

#Region "Properties"

  ReadOnly Property IsEnabled As Boolean

#End Region

#Region "Subs"

  Sub IncrementMadBuildDataTableRows(ByVal pDataSource As String, ByVal pTableType As String, ByVal pCount As Integer)
  Sub IncrementMadBuildDataTables(ByVal pDataSource As String, ByVal pTableType As String)
  Sub IncrementQsWsConnectionAttempt(ByVal pConnectionAttempt As Integer, ByVal pWasSuccessful As Boolean)
  Sub IncrementQixCallsTotal(ByVal pMethod As String, ByVal pStatus As String)
  Sub IncrementLogTotal(ByVal pLevel As String)
  Sub IncrementActionTotal(ByVal pType As String, ByVal pResult As String)
  Sub IncrementTaskTotalMilliSeconds(ByVal pTaskInitiator As String, ByVal pCount As Integer)
  Sub IncrementTaskTotalCpuMilliSeconds(ByVal pTaskInitiator As String, ByVal pCount As Integer)
  Sub IncrementTaskTotal(ByVal pResult As String)
  ''' <summary>
  ''' Besides its labels, this call takes the response code and the elapsed time in milliseconds as
  ''' a Double, so one call carries both a count and a duration.
  ''' </summary>
  Sub IncrementHttpRequestTotal(ByVal pHttpMethod As String, ByVal pFolder As String, ByVal pRequestType As String, ByVal pHttpResponseCode As Integer, ByVal pElapsedMilliseconds As Double)
  Sub IncrementImageCaptureTotalMilliseconds(ByVal pResult As String, ByVal pMilliseconds As Integer)
  ''' <summary>
  ''' Sets a Double value rather than adding to a counter, unlike the Increment members.
  ''' </summary>
  Sub SetExecutions(ByVal pVal As Double)
  Sub RefreshMachineStats()
  Sub IncrementDbBytesInserted(ByVal pBytes As Integer)
  Sub IncrementDbBytesUpdated(ByVal pBytes As Integer)
  Sub IncrementDbBytesRead(ByVal pBytes As Integer)
  Sub IncrementDbInsertOperation(ByVal pTable As String)
  Sub IncrementDbSelectOperation(ByVal pTablesIdentifier As String)
  Sub IncrementDbUpdateOperation(ByVal pTablesIdentifier As String)
  Sub IncrementDbDeleteOperation(ByVal pTablesIdentifier As String)
  Sub IncrementEntityOperation(ByVal pOperation As String, ByVal pResult As String)
  ''' <summary>
  ''' Attachment bytes are a Long, so totals beyond the Integer range fit; the attempt number is a
  ''' Short.
  ''' </summary>
  Sub IncrementEmailSentMetrics(ByVal pAttemptNumber As Short, ByVal pProvider As String, ByVal pRecipientCount As Integer, ByVal pAttachmentCount As Integer, ByVal pAttachmentBytes As Long)
  Sub IncrementThreadStart(ByVal pName As String)

#End Region

End Interface
End Namespace
