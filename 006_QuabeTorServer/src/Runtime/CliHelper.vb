' Administrative command-line helper: each instance creates one Repository for a repository file
' that is checked to exist, and serves reports and maintenance operations against it, while shared
' members need no repository and work on log files, Windows event logs and DataTable conversion.
' Most read operations build a System.Data.DataTable with fixed columns filled positionally.
' Callers can trim those columns with FilterColumns and turn the table into JSON or
' newline-delimited JSON with the two converters. Write operations change entities in memory, then
' call PersistEntity or DeleteEntity and report failures through exceptions or a caller-supplied
' logging delegate. The shared constructor initialises the entity model once before any member
' runs, and CleanHistory pages through past task executions until an empty page, a deletion limit
' or cancellation stops it.
Imports System.Data.SqlClient
Imports System.Security.Claims
Imports System.Text.RegularExpressions
Imports System.Threading
Imports QuabeTor.Server.Extensions
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Licensing
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Cryptography
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Security
Imports Newtonsoft.Json

Namespace Runtime

    ''' <summary>
    ''' Instance members read and change the repository passed to the constructor; shared members
    ''' can be called before any instance exists.
    ''' </summary>
    Public Class CliHelper

        Inherits System.Object

#Region "Construction"

        ''' <summary>
        ''' Runs once, before the first instance is created or any shared member is called, so the
        ''' entity model is initialised before Repository or any entity type is touched.
        ''' </summary>
        Shared Sub New()
            EntityModel.Initialize(True)
        End Sub

        ''' <summary>
        ''' A path with no existing file is rejected before the Repository is created, so every
        ''' instance holds a repository built from a file that existed at construction time.
        ''' </summary>
        Public Sub New(pRepositoryPath As String)
            MyBase.New()

#Region "Input validation"

            ' A plain Exception carrying the path is raised, and no Repository is created in that
            ' case.
            If Not System.IO.File.Exists(pRepositoryPath) Then Throw New Exception(String.Format("Repository file '{0}' does not exist.", pRepositoryPath))

#End Region

            _m_RepositoryPath = pRepositoryPath
            ' The same path is kept beside the Repository because GetRepositorySummary reads the
            ' file size from it.
            _m_Repository = New Repository(pRepositoryPath)

        End Sub

#End Region

#Region "Internal classes"

        ''' <summary>
        ''' Plain data holder for one execution log entry. GetExecutionLogEntries fills it, and for
        ''' json and ndjson output an array of these goes into the Logs cell and is serialised by
        ''' property name.
        ''' </summary>
        Friend Class LogLine

            Inherits System.Object

            ''' <summary>
            ''' 1-based position of the entry within the execution's full log; it stays unchanged
            ''' when only the newest entries are kept.
            ''' </summary>
            Public Property Index As Integer

            Public Property Message As String

            Public Property AdditionalInformation As String

            Public Property StackTrace As String

            Public Property Timestamp As DateTime

            ''' <summary>
            ''' Seconds since the Unix epoch for Timestamp.
            ''' </summary>
            Public Property TimestampUnix As Long

            Public Property Type As String

            ''' <summary>
            ''' Copied from the notification; the text output adds the matching extra line only when
            ''' this is True.
            ''' </summary>
            Public Property HasAdditionalInformation As Boolean

            Public Property HasStackTrace As Boolean

        End Class

#End Region

#Region "Public code"

        ''' <summary>
        ''' Set once in the constructor and shared by every instance method; nothing replaces it
        ''' afterwards.
        ''' </summary>
        Private ReadOnly _m_Repository As Repository

        Private ReadOnly Property m_Repository As Repository
            Get
                Return _m_Repository
            End Get
        End Property

        ''' <summary>
        ''' Overwritten by the constructor; read only to report the repository file size.
        ''' </summary>
        Private ReadOnly _m_RepositoryPath As String = String.Empty

        Private ReadOnly Property m_RepositoryPath As String
            Get
                Return _m_RepositoryPath
            End Get
        End Property

        ''' <summary>
        ''' Serialises the table as a JSON array with one object per row, keyed by column name in
        ''' column order. A null table gives an empty string, while a table with no rows gives an
        ''' empty array. pIndent switches Json.NET to indented output.
        ''' </summary>
        Public Shared Function ConvertDataTableToJson(pDataTable As System.Data.DataTable, Optional pIndent As Boolean = False) As String

#Region "Input validation"

            If pDataTable Is Nothing Then Return String.Empty

#End Region

            ' Deferred query: each row becomes a dictionary only when the serialiser enumerates
            ' it, so the table must not change until serialisation has finished. ToDictionary
            ' cannot meet duplicate keys, because DataTable does not allow two columns with
            ' exactly the same name.
            Dim _RowsAsDictionary = From row As System.Data.DataRow In pDataTable.Rows
                                    Select pDataTable.Columns.Cast(Of System.Data.DataColumn) _
                                    .ToDictionary(Function(col As System.Data.DataColumn) col.ColumnName,
                                                  Function(col As System.Data.DataColumn) row(col))

            If pIndent Then
                Return Newtonsoft.Json.JsonConvert.SerializeObject(_RowsAsDictionary, formatting:=Formatting.Indented)
            Else
                Return Newtonsoft.Json.JsonConvert.SerializeObject(_RowsAsDictionary)
            End If

        End Function

        ''' <summary>
        ''' Produces newline-delimited JSON: each row is serialised on its own and written as one
        ''' line ending in Environment.NewLine, so a two-row table gives two lines and a trailing
        ''' line break. A null table or a table with no rows gives an empty string.
        ''' </summary>
        Public Shared Function ConvertDataTableToNdJson(pDataTable As System.Data.DataTable) As String

#Region "Input validation"

            If pDataTable Is Nothing Then Return String.Empty

#End Region

            ' Same lazy row-to-dictionary projection as in ConvertDataTableToJson.
            Dim _RowsAsDictionary = From row As System.Data.DataRow In pDataTable.Rows
                                    Select pDataTable.Columns.Cast(Of System.Data.DataColumn) _
                                    .ToDictionary(Function(pCol As System.Data.DataColumn) pCol.ColumnName,
                                                 Function(pCol As System.Data.DataColumn) row(pCol))

            Dim _Builder As New System.Text.StringBuilder

            ' Each dictionary is serialised without indentation, so one row always stays on one
            ' line.
            For Each _Item In _RowsAsDictionary
                Dim _JItem = Newtonsoft.Json.JsonConvert.SerializeObject(_Item)
                _Builder.AppendLine(_JItem)
            Next

            Return _Builder.ToString

        End Function

        ''' <summary>
        ''' Changes the given table in place. When an include list is given, only the named columns
        ''' stay, and the exclude list then removes named columns from what is left. Names are split
        ''' on commas, trimmed and lower-cased, so 'Id, TaskName' keeps the columns Id and TaskName.
        ''' A list made only of commas still counts as given, but it names nothing, so every column
        ''' is removed.
        ''' </summary>
        Public Shared Sub FilterColumns(pDataTable As System.Data.DataTable, pColumnsToInclude As String, pColumnsToExclude As String, pFormat As String)

            Dim _ColumnsToInclude As IEnumerable(Of String) = Nothing
            ' Starts as an empty list so the exclude loop below runs zero times when no exclude
            ' names are given.
            Dim _ColumnsToExclude As IEnumerable(Of String) = New List(Of String)

            If Not String.IsNullOrEmpty(pColumnsToExclude) Then
                _ColumnsToExclude = pColumnsToExclude.Split({","}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim.ToLower)
            End If

            If Not String.IsNullOrEmpty(pColumnsToInclude) Then

                _ColumnsToInclude = pColumnsToInclude.Split({","}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim.ToLower)

                ' Names are gathered first and removed afterwards, because removing from Columns
                ' while enumerating it would break the enumeration.
                Dim _ColumnsToRemove As New List(Of String)

                For Each _Column As System.Data.DataColumn In pDataTable.Columns
                    ' Compares lower-cased column names with the lower-cased list, so the letter
                    ' case in the request does not matter.
                    If Not _ColumnsToInclude.Contains(_Column.ColumnName.ToLower) Then _ColumnsToRemove.Add(_Column.ColumnName)
                Next

                For Each _ColumnToRemove In _ColumnsToRemove
                    pDataTable.Columns.Remove(_ColumnToRemove)
                Next

            End If

            ' Columns.Remove throws ArgumentException for a name the table does not have, so each
            ' excluded name must still exist after the include step has run.
            For Each _ColToRemove In _ColumnsToExclude
                pDataTable.Columns.Remove(_ColToRemove)
            Next

        End Sub

        ''' <summary>
        ''' Reads the server's daily text logs and the restarter's daily logs in pLogFolder for
        ''' today and the pMaxAgeInDays days before it, and returns every accepted line as one
        ''' table. A folder that does not exist raises an exception. For each day the main log's
        ''' lines come first and the restarter's follow, so rows run in day order and in file order
        ''' within a day.
        ''' </summary>
        Public Shared Function GetLogEntries(pMaxAgeInDays As Integer, pLogFolder As String, pIncludeDebugLogs As Boolean) As System.Data.DataTable

#Region "Input validation"

            If Not System.IO.Directory.Exists(pLogFolder) Then Throw New Exception(String.Format("'{0}' is not a valid directory.", pLogFolder))

#End Region

            ' Rows.Add below fills columns by position, so this order must match both Add calls.
            Dim _Result As New System.Data.DataTable()
            _Result.Columns.Add("Timestamp", GetType(DateTime))
            _Result.Columns.Add("TimestampUnix", GetType(Long))
            _Result.Columns.Add("Filename", GetType(String))
            _Result.Columns.Add("RuntimeContextId", GetType(String))
            _Result.Columns.Add("Version", GetType(String))
            _Result.Columns.Add("ManagedThreadId", GetType(String))
            _Result.Columns.Add("ComponentName", GetType(String))
            _Result.Columns.Add("Type", GetType(String))
            _Result.Columns.Add("Message", GetType(String))

            ' Counted from midnight today. With pMaxAgeInDays = 2 the loop reads today minus 2,
            ' today minus 1 and today, three days in all, and 0 reads only today. A negative value
            ' puts the loop's upper bound below 0, so nothing is read.
            Dim _EarliestDate As Date = Date.Today.AddDays(-pMaxAgeInDays)

            For _Delta As Integer = 0 To pMaxAgeInDays

                Dim _DateToRead As Date = _EarliestDate.AddDays(_Delta)

                ' Both log file names for the day are built from this yyyy-MM-dd text.
                Dim _ProcessLogFilename As String = _DateToRead.ToString("yyyy-MM-dd")

                ' This combined path is the value that lands in the Filename column.
                Dim _ProcessLogRelativePath As String = System.IO.Path.Combine(pLogFolder, String.Format("{0}.txt", _ProcessLogFilename))
                Dim _ProcessLogAbsolutePath As String = System.IO.Path.Combine(pLogFolder, _ProcessLogRelativePath)

                ' A missing file for a day is not an error; that day simply adds no rows.
                If System.IO.File.Exists(_ProcessLogAbsolutePath) Then

                    For Each _LineText In System.IO.File.ReadAllLines(_ProcessLogAbsolutePath)

                        ' A main log line holds seven tab-separated fields: timestamp,
                        ' RuntimeContextId, Version, ManagedThreadId, ComponentName, type and
                        ' message, in the same order as the columns.
                        Dim _LineParts As String() = _LineText.Split(ControlChars.Tab)

                        ' Any other field count, for example a message that itself contains a tab,
                        ' skips the line after breaking into an attached debugger.
                        If _LineParts.Length <> 7 Then
                            System.Diagnostics.Debugger.Break()
                            Continue For
                        End If

                        Dim _LogEntryType As String = _LineParts(5)?.Trim()
                        Dim _LogEntryMessage As String = _LineParts(6)?.Trim()

                        ' Unless debug logs are requested, debug entries keep their row, type and
                        ' timestamp but lose their message text. The type test ignores letter
                        ' case.
                        If Not pIncludeDebugLogs AndAlso _LogEntryType.ToLower = "debug" Then _LogEntryMessage = "*** redacted ***"

                        Dim _Timestamp As String = _LineParts(0)
                        ' CDate parses the text with the current culture and throws on text it
                        ' cannot read, which ends the whole call. The parsed value has no UTC
                        ' kind, so DateTimeOffset applies the local offset when it computes the
                        ' Unix seconds.
                        Dim _TimestampUnix = New DateTimeOffset(CDate(_Timestamp)).ToUnixTimeSeconds

                        ' The Timestamp cell receives the original text, and the DataTable
                        ' converts it to the DateTime column type.
                        _Result.Rows.Add(_Timestamp, _TimestampUnix, _ProcessLogRelativePath, _LineParts(1)?.Trim(), _LineParts(2)?.Trim(), _LineParts(3)?.Trim(), _LineParts(4)?.Trim(), _LogEntryType, _LogEntryMessage)
                    Next

                End If

                ' The restarter's log for the same day follows, named Restarter-yyyy-MM-dd.txt in
                ' the same folder.
                _ProcessLogRelativePath = System.IO.Path.Combine(pLogFolder, String.Format("Restarter-{0}.txt", _ProcessLogFilename))
                _ProcessLogAbsolutePath = System.IO.Path.Combine(pLogFolder, _ProcessLogRelativePath)

                If System.IO.File.Exists(_ProcessLogAbsolutePath) Then

                    For Each _LineText In System.IO.File.ReadAllLines(_ProcessLogAbsolutePath)

                        Dim _LineParts As String() = _LineText.Split(ControlChars.Tab)

                        ' Restarter lines have either three fields (timestamp, component, message)
                        ' or four (timestamp, component, type, message); lines with any other
                        ' count are skipped.
                        If _LineParts.Length <> 3 AndAlso _LineParts.Length <> 4 Then
                            System.Diagnostics.Debugger.Break()
                            Continue For
                        End If

                        Dim _Timestamp As String = _LineParts(0)
                        Dim _TimestampUnix = New DateTimeOffset(CDate(_Timestamp)).ToUnixTimeSeconds

                        ' Three-field lines carry no type and are reported as INFORMATION.
                        Dim _Type As String = "INFORMATION"
                        Dim _Message As String = _LineParts(2)?.Trim()

                        If _LineParts.Length = 4 Then
                            _Type = _LineParts(2)?.Trim()
                            ' The restarter's Error type is renamed EXCEPTION, and other
                            ' four-field types pass through unchanged.
                            If _Type = "Error" Then _Type = "EXCEPTION"
                            _Message = _LineParts(3)?.Trim()
                        End If

                        ' RuntimeContextId, Version and ManagedThreadId stay empty for restarter
                        ' rows, and field 1 fills ComponentName.
                        _Result.Rows.Add(_Timestamp, _TimestampUnix, _ProcessLogRelativePath, Nothing, Nothing, Nothing, _LineParts(1)?.Trim(), _Type, _Message)
                    Next

                End If

            Next

            Return _Result

        End Function

        ''' <summary>
        ''' Builds a one-row table with counts of eight entity types, values from the server,
        ''' backup, instance and licence configurations, and the repository file size.
        ''' </summary>
        Public Function GetRepositorySummary() As System.Data.DataTable

            Dim _EntityCount_PastTaskExecution As Integer = m_Repository.CountEntities(Of PastTaskExecution)()
            Dim _EntityCount_EMailServer As Integer = m_Repository.CountEntities(Of EMailServer)()
            Dim _EntityCount_Report As Integer = m_Repository.CountEntities(Of Report)()
            Dim _EntityCount_Workspace As Integer = m_Repository.CountEntities(Of Workspace)()
            Dim _EntityCount_User As Integer = m_Repository.CountEntities(Of User)()
            Dim _EntityCount_Task As Integer = m_Repository.CountEntities(Of Task)()
            Dim _EntityCount_Datasource As Integer = m_Repository.CountEntities(Of Datasource)()
            Dim _EntityCount_IdentityProvider As Integer = m_Repository.CountEntities(Of IdentityProvider)()

            ' Each configuration is taken with First, so a repository lacking any one of them
            ' makes the call throw InvalidOperationException.
            Dim _ServerConfiguration As ServerConfiguration = m_Repository.QueryEntities(Of ServerConfiguration)().First()
            Dim _BackupConfiguration As BackupConfiguration = m_Repository.QueryEntities(Of BackupConfiguration)().First()
            Dim _InstanceConfiguration As InstanceConfiguration = m_Repository.QueryEntities(Of InstanceConfiguration)().First()
            ' The licence is rebuilt from the stored activation code, and its licensee, packages
            ' and expiry come from that decoded licence.
            Dim _License As Licensing.License = License.FromActivationCode(m_Repository.QueryEntities(Of LicenseConfiguration)().First.ActivationCode)

            ' Stays Nothing for a licence without expiration, which leaves the
            ' LicenseExpirationUtc cell empty.
            Dim _LicenseExpiryDate As DateTime? = Nothing

            If _License.HasExpiration Then
                _LicenseExpiryDate = _License.ExpirationDateTimeUtc
            End If

            ' Values are added by position, so this column order must match the Rows.Add argument
            ' order; WorkspaceCount comes before ReportCount in both.
            Dim _Result As New System.Data.DataTable
            _Result.Columns.Add("SizeOnDisk", GetType(Long))
            _Result.Columns.Add("PastTaskExecutionCount", GetType(Integer))
            _Result.Columns.Add("EMailServerCount", GetType(Integer))
            _Result.Columns.Add("WorkspaceCount", GetType(Integer))
            _Result.Columns.Add("ReportCount", GetType(Integer))
            _Result.Columns.Add("TaskCount", GetType(Integer))
            _Result.Columns.Add("UserCount", GetType(Integer))
            _Result.Columns.Add("DatasourceCount", GetType(Integer))
            _Result.Columns.Add("IdentityProviderCount", GetType(Integer))
            _Result.Columns.Add("ServiceEndpointCount", GetType(Integer))
            _Result.Columns.Add("FullyQualifiedDomainName", GetType(String))
            _Result.Columns.Add("EnableHttp", GetType(Boolean))
            _Result.Columns.Add("HttpPort", GetType(Integer))
            _Result.Columns.Add("EnableHttps", GetType(Boolean))
            _Result.Columns.Add("HttpsPort", GetType(Integer))
            _Result.Columns.Add("HttpsCertificateThumbprint", GetType(String))
            _Result.Columns.Add("EnableDebugMode", GetType(Boolean))
            _Result.Columns.Add("DefaultCulture", GetType(String))
            _Result.Columns.Add("Edition", GetType(String))
            _Result.Columns.Add("Licensee", GetType(String))
            _Result.Columns.Add("LicenseParallelExecutions", GetType(String))
            _Result.Columns.Add("LicensePackages", GetType(String))
            _Result.Columns.Add("LicensePackagesDetailed", GetType(String))
            _Result.Columns.Add("LicenseExpirationUtc", GetType(DateTime))
            _Result.Columns.Add("BackupIsActive", GetType(Boolean))
            _Result.Columns.Add("BackupFrequency", GetType(String))
            _Result.Columns.Add("BackupDestinationDirectoryPath", GetType(String))
            _Result.Columns.Add("BackupNumberOfBackupsToKeep", GetType(Int16))
            _Result.Columns.Add("BackupCompressToZipFiles", GetType(Boolean))
            _Result.Columns.Add("RepositoryCleanUpHour", GetType(Integer))

            ' FileInfo.Length is the size in bytes of the repository file at the time of the call.
            ' LicensePackages joins package names with commas, while LicensePackagesDetailed joins
            ' one Name:HasExpiration:ExpirationDateTimeUtc triple per package, so two packages
            ' give two triples separated by a comma.
            _Result.Rows.Add(New System.IO.FileInfo(m_RepositoryPath).Length,
                             _EntityCount_PastTaskExecution,
                             _EntityCount_EMailServer,
                             _EntityCount_Workspace,
                             _EntityCount_Report,
                             _EntityCount_Task,
                             _EntityCount_User,
                             _EntityCount_Datasource,
                             _EntityCount_IdentityProvider,
                             _ServerConfiguration.ServiceEndpoints.Count,
                             _ServerConfiguration.FullyQualifiedDomainName,
                             _ServerConfiguration.EnableHttp,
                             _ServerConfiguration.HttpPort,
                             _ServerConfiguration.EnableHttps,
                             _ServerConfiguration.HttpsPort,
                             _ServerConfiguration.HttpsCertificateThumbprint,
                             _ServerConfiguration.EnableDebugMode,
                             _ServerConfiguration.DefaultCulture,
                             _InstanceConfiguration.Edition.ToString(),
                             _License.Licensee,
                             _License.ParallelExecutions,
                             String.Join(",", _License.Packages.Select(Function(pPackage As LicensePackage) pPackage.Name)),
                             String.Join(",", _License.Packages.Select(Function(pPackage As LicensePackage) String.Format("{0}:{1}:{2}", pPackage.Name, pPackage.HasExpiration, pPackage.ExpirationDateTimeUtc))),
                             _LicenseExpiryDate,
                             _BackupConfiguration.IsActive,
                             _BackupConfiguration.Frequency.ToString(),
                             _BackupConfiguration.DestinationDirectoryPath,
                             _BackupConfiguration.NumberOfBackupsToKeep,
                             _BackupConfiguration.CompressToZipFiles,
                             _ServerConfiguration.RepositoryCleanUpHour)

            Return _Result

        End Function

        ''' <summary>
        ''' Hands straight on to Repository.Optimize; RemoveExpiredContent makes the same call at
        ''' the end of a real run.
        ''' </summary>
        Public Sub Optimise()

            m_Repository.Optimize()

        End Sub

        ''' <summary>
        ''' Deletes past task execution history page by page, newest first. When pMaxAgeInDays is
        ''' above 0, pages hold only executions older than the cutoff if pCleanBackwards is True, or
        ''' newer than it otherwise; 0 or less applies no date filter. A negative pLimit means no
        ''' limit. Errors on one entity are counted and reported through pWriteToConsoleFn and do
        ''' not stop the run.
        ''' </summary>
        Public Sub CleanHistory(pCancellationTokenSource As CancellationTokenSource, pMaxAgeInDays As Integer, pLimit As Integer, pCleanBackwards As Boolean, pWriteToConsoleFn As Action(Of String), pUseReducedLogging As Boolean)

            ' Page size used by every query.
            Dim l_MaxTasks As Integer = 1000

            ' Counts every deleted entity, report documents included; the final summary reports
            ' this number.
            Dim l_DeletedEntityCount As Integer = 0
            ' Counts deleted report documents only.
            Dim l_DeletedReportDocumentCount As Integer = 0
            ' Counts deleted executions and requests, without their report documents; pLimit and
            ' the paging offset both use this count.
            Dim l_DeletedEntitiesCount As Integer = 0
            ' Grows by one for every entity examined, whether it was deleted, skipped or failed,
            ' and feeds both the skip offset and the progress count.
            Dim l_DeletedReportDocumentsCount As Integer = 0
            Dim l_SkippedCount As Integer = 0
            Dim l_ErrorCount As Integer = 0

            ' MinValue means no page has been seen yet. Both dates are widened from each page and
            ' printed in the final summary.
            Dim l_MinDate As DateTime = DateTime.MinValue
            Dim l_MaxDate As DateTime = DateTime.MinValue

            ' Counted once before any deletion and used as the denominator of the progress
            ' messages.
            Dim l_TotalEntityCount As Integer = m_Repository.CountEntities(Of PastTaskExecution)()
            Dim l_PageCounter As Integer = 0

            pWriteToConsoleFn.Invoke($"There are a total {l_TotalEntityCount} {NameOf(PastTaskExecution)} entities")

            Do

                l_PageCounter += 1

                ' Each pass asks again for the newest 1000 matching entries. Deleted entries drop
                ' out of the next result; the entries examined but left in place (skipped or
                ' failed) stay at its top and are skipped, so the following query returns the next
                ' batch.
                Dim l_Condtitions As New List(Of EntityQueryComponent) From
                    {
                        New EntityPropertyQueryOrderBy("StartDateTimeUtc", EntityQuerySortOrder.Descending),
                        New EntityQuerySkip(l_DeletedReportDocumentsCount - l_DeletedEntitiesCount),
                        New EntityQueryLimit(l_MaxTasks)
                    }

                ' The cutoff is the local current time minus pMaxAgeInDays, compared by ticks with
                ' StartDateTimeUtc.
                If pMaxAgeInDays > 0 Then

                    Dim l_AgeCondition As DateTime = (Date.Now.AddDays(-pMaxAgeInDays))

                    If pCleanBackwards Then
                        ' Backwards selects executions started before the cutoff. For example,
                        ' pMaxAgeInDays = 30 leaves the last 30 days alone and deletes what came
                        ' before them.
                        l_Condtitions.Add(New EntityPropertyQueryCondition("StartDateTimeUtc", EntityPropertyQueryOperator.LessThan, l_AgeCondition.Ticks))
                    Else
                        ' Otherwise only executions started after the cutoff are selected, that is
                        ' the most recent pMaxAgeInDays days.
                        l_Condtitions.Add(New EntityPropertyQueryCondition("StartDateTimeUtc", EntityPropertyQueryOperator.GreaterThan, l_AgeCondition.Ticks))
                    End If

                End If

                pWriteToConsoleFn($"Querying for {NameOf(PastTaskExecution)} entities to delete")

                ' The condition list is rebuilt on every pass, so each query's skip offset
                ' includes the counters from all earlier pages.
                Dim l_PageOfEntities As EntityList(Of PastTaskExecution) = m_Repository.QueryEntities(Of PastTaskExecution)(l_Condtitions.ToArray)

                ' Deferred projection: each Min or Max call below enumerates the page again.
                Dim l_ExecutionDateTimes As IEnumerable(Of DateTime) = l_PageOfEntities.Select(Function(pPastTaskExecution As PastTaskExecution) pPastTaskExecution.StartDateTimeUtc)

                ' Besides the limit and cancellation, an empty page is the only way the loop ends.
                If l_PageOfEntities.Count = 0 Then
                    pWriteToConsoleFn($"No more pages of {l_PageOfEntities.Count} executions to process")
                    Exit Do
                Else
                    pWriteToConsoleFn($"Processing page {l_PageCounter} which contains {l_PageOfEntities.Count} possible executions to delete between {l_ExecutionDateTimes.Min} and {l_ExecutionDateTimes.Max}")
                End If

                ' Example: if the first page spans times T1 to T2, both dates take that span; a
                ' later page reaching back before T1 lowers l_MinDate, and l_MaxDate keeps the
                ' largest time seen.
                If l_MinDate = DateTime.MinValue Then
                    l_MinDate = l_ExecutionDateTimes.Min
                Else
                    l_MinDate = {l_MinDate, l_ExecutionDateTimes.Min}.Min
                End If

                ' Starting from MinValue needs no special case here, because any real date is at
                ' least as large.
                l_MaxDate = {l_MaxDate, l_ExecutionDateTimes.Max}.Max

                ' Per-entity messages go through this delegate. With reduced logging it becomes a
                ' no-op, and only the periodic progress line, error messages and summaries are
                ' written.
                Dim l_LogToConsole As Action(Of Object) = AddressOf pWriteToConsoleFn.Invoke

                If pUseReducedLogging Then
                    l_LogToConsole = Sub(pMessage As Object)
                                         ' Do nothing
                                     End Sub
                End If

                For Each l_EntityWrapper As PastTaskExecution In l_PageOfEntities

                    ' Counted before the Try, so entities that fail also move the skip offset
                    ' forward.
                    l_DeletedReportDocumentsCount += 1

                    Try

                        ' The type tests below compare exact runtime types, so a subclass of any
                        ' listed type falls through to a Skipped branch.
                        Dim l_EntityWrapperType As Type = l_EntityWrapper.GetType

                        ' For requested executions, DeleteEntity receives the request entity and,
                        ' for document requests, their report documents; the execution wrapper
                        ' itself is not passed to DeleteEntity in this branch.
                        If l_EntityWrapperType = GetType(PastRequestedTaskExecution) Then

                            Dim l_PastRequestedTaskExecution As PastRequestedTaskExecution = l_EntityWrapper.CastAs(Of PastRequestedTaskExecution)()
                            Dim l_RequestType As Type = l_PastRequestedTaskExecution.Request.GetType

                            If l_RequestType = GetType(ExecuteTaskRequest) Then

                                ' Delete the task request

                                Dim l_ExecuteTaskRequest As ExecuteTaskRequest = l_PastRequestedTaskExecution.Request.CastAs(Of ExecuteTaskRequest)

                                ' A failed result is turned into an exception so that the Catch
                                ' below counts and reports it like any other error.
                                Dim l_DeleteTaskRequestResult As RepositoryOperationResult = m_Repository.DeleteEntity(l_ExecuteTaskRequest)

                                If Not l_DeleteTaskRequestResult.Success Then Throw New Exception($"Error deleting {NameOf(ExecuteTaskRequest)} - {l_DeleteTaskRequestResult.ValidationResult}")

                                l_DeletedEntityCount += 1
                                l_DeletedEntitiesCount += 1

                                l_LogToConsole($"{l_EntityWrapper.StartDateTimeUtc} - {l_EntityWrapper.Id.ToString} - {l_EntityWrapper.TypeName} - deleted")

                            Else

                                If (l_RequestType = GetType(CreateReportDocumentRequest)) Then

                                    ' Get the delete report document request
                                    Dim l_CreateReportDocumentRequest As CreateReportDocumentRequest = l_PastRequestedTaskExecution.Request.CastAs(Of CreateReportDocumentRequest)

                                    ' Having linked the await report document and past task execution, delete the request

                                    Dim l_DeleteRequestResult As RepositoryOperationResult = m_Repository.DeleteEntity(l_CreateReportDocumentRequest)

                                    If Not l_DeleteRequestResult.Success Then Throw New Exception($"Error deleting {NameOf(CreateReportDocumentRequest)} - {l_DeleteRequestResult.ValidationResult}")

                                    ' The request counts toward pLimit and the paging offset; its
                                    ' report documents, deleted next, add only to the document and
                                    ' total counts.
                                    l_DeletedEntityCount += 1
                                    l_DeletedEntitiesCount += 1

                                    l_LogToConsole($"{l_EntityWrapper.StartDateTimeUtc} - {l_EntityWrapper.Id.ToString} - {l_EntityWrapper.TypeName} - deleted")

                                    'Delete each report document

                                    If l_CreateReportDocumentRequest.ReportDocument IsNot Nothing Then

                                        ' If this delete fails after the request delete has
                                        ' succeeded, the request stays counted as deleted and the
                                        ' entity is also counted as an error.
                                        l_DeleteRequestResult = m_Repository.DeleteEntity(l_CreateReportDocumentRequest.ReportDocument)

                                        If Not l_DeleteRequestResult.Success Then Throw New Exception($"{vbTab}Error deleting {NameOf(ReportDocument)} - {l_DeleteRequestResult.ValidationResult}")

                                        l_DeletedReportDocumentCount += 1
                                        l_DeletedEntityCount += 1

                                        l_LogToConsole($"{vbTab}{l_EntityWrapper.StartDateTimeUtc} - {l_EntityWrapper.Id.ToString} - {l_CreateReportDocumentRequest.ReportDocument.TypeName} - deleted")

                                    Else

                                        ' A request without a document is still a successful
                                        ' deletion; only this note is logged.
                                        l_LogToConsole($"{vbTab}{l_EntityWrapper.StartDateTimeUtc} - {l_EntityWrapper.Id.ToString} - Empty {NameOf(ReportDocument)}")

                                    End If

                                Else

                                    If (l_RequestType = GetType(CreateReportDocumentsRequest)) Then

                                        ' Get the await report document request
                                        Dim l_CreateReportDocumentsRequest As CreateReportDocumentsRequest = l_PastRequestedTaskExecution.Request.CastAs(Of CreateReportDocumentsRequest)

                                        ' Having linked the await report document and past task execution, delete the request

                                        Dim l_DeleteRequestResult As RepositoryOperationResult = m_Repository.DeleteEntity(l_CreateReportDocumentsRequest)

                                        ' Same rule as for the single-document request: the
                                        ' request is deleted first, and its documents follow one
                                        ' by one.
                                        If Not l_DeleteRequestResult.Success Then Throw New Exception($"Error deleting {NameOf(CreateReportDocumentsRequest)} - {l_DeleteRequestResult.ValidationResult}")

                                        l_DeletedEntityCount += 1
                                        l_DeletedEntitiesCount += 1

                                        l_LogToConsole($"{l_EntityWrapper.StartDateTimeUtc} - {l_EntityWrapper.Id.ToString} - {l_EntityWrapper.TypeName} - deleted")

                                        'Delete each report document

                                        For Each l_ReportDocument As ReportDocument In l_CreateReportDocumentsRequest.ReportDocuments

                                            ' A failed document delete throws, so any later
                                            ' documents of this request are not deleted in this
                                            ' pass.
                                            l_DeleteRequestResult = m_Repository.DeleteEntity(l_ReportDocument)

                                            If Not l_DeleteRequestResult.Success Then Throw New Exception($"Error deleting {NameOf(ReportDocument)} - {l_DeleteRequestResult.ValidationResult}")

                                            l_DeletedReportDocumentCount += 1
                                            l_DeletedEntityCount += 1

                                            l_LogToConsole($"{vbTab}{l_EntityWrapper.StartDateTimeUtc} - {l_EntityWrapper.Id.ToString} - {l_ReportDocument.TypeName} - deleted")

                                        Next

                                    Else

                                        ' Requested executions with any other request type are
                                        ' left in place and counted as skipped, so they raise the
                                        ' skip offset for later pages.
                                        l_LogToConsole($"{l_EntityWrapper.StartDateTimeUtc} - {l_EntityWrapper.Id.ToString} - {l_EntityWrapper.TypeName} - Skipped")

                                        l_SkippedCount += 1
                                        Debugger.Break()

                                    End If

                                End If

                            End If

                        Else
                            ' Initiated, scheduled, alert and subscription executions are passed
                            ' directly to DeleteEntity as the execution entity.
                            If l_EntityWrapperType = GetType(PastInitiatedTaskExecution) Then

                                Dim l_PastInitiatedTaskExecution As PastInitiatedTaskExecution = l_EntityWrapper.CastAs(Of PastInitiatedTaskExecution)()

                                Dim l_DeleteResult As RepositoryOperationResult = m_Repository.DeleteEntity(l_PastInitiatedTaskExecution)

                                If Not l_DeleteResult.Success Then Throw New Exception($"Error deleting {NameOf(PastInitiatedTaskExecution)} - {l_DeleteResult.ValidationResult}")

                                l_DeletedEntityCount += 1
                                l_DeletedEntitiesCount += 1

                                l_LogToConsole($"{l_PastInitiatedTaskExecution.StartDateTimeUtc} - {l_PastInitiatedTaskExecution.Id.ToString} - {l_PastInitiatedTaskExecution.Task.Name} - {l_PastInitiatedTaskExecution.TypeName} - deleted")

                            Else
                                If l_EntityWrapperType = GetType(PastScheduledTaskExecution) Then

                                    Dim l_PastScheduledTaskExecution As PastScheduledTaskExecution = l_EntityWrapper.CastAs(Of PastScheduledTaskExecution)()

                                    Dim l_DeleteResult As RepositoryOperationResult = m_Repository.DeleteEntity(l_PastScheduledTaskExecution)

                                    If Not l_DeleteResult.Success Then Throw New Exception($"Error deleting {l_PastScheduledTaskExecution.TypeName} - {l_DeleteResult.ValidationResult}")

                                    l_DeletedEntityCount += 1
                                    l_DeletedEntitiesCount += 1

                                    l_LogToConsole($"{l_PastScheduledTaskExecution.StartDateTimeUtc} - {l_PastScheduledTaskExecution.Id.ToString} - {l_PastScheduledTaskExecution.Task.Name} - {l_PastScheduledTaskExecution.TypeName} - deleted")

                                Else

                                    If l_EntityWrapperType = GetType(PastScheduledAlertTaskExecution) Then

                                        Dim l_PastScheduledAlertTaskExecution As PastScheduledAlertTaskExecution = l_EntityWrapper.CastAs(Of PastScheduledAlertTaskExecution)()

                                        Dim l_DeleteResult As RepositoryOperationResult = m_Repository.DeleteEntity(l_PastScheduledAlertTaskExecution)

                                        If Not l_DeleteResult.Success Then Throw New Exception($"Error deleting {l_PastScheduledAlertTaskExecution.TypeName} - {l_DeleteResult.ValidationResult}")

                                        l_DeletedEntityCount += 1
                                        l_DeletedEntitiesCount += 1

                                        l_LogToConsole($"{l_PastScheduledAlertTaskExecution.StartDateTimeUtc} - {l_PastScheduledAlertTaskExecution.Id.ToString} - {l_PastScheduledAlertTaskExecution.TypeName} - deleted")

                                    Else

                                        If l_EntityWrapperType = GetType(PastScheduledSubscriptionTaskExecution) Then

                                            Dim l_PastScheduledSubscriptionTaskExecution As PastScheduledSubscriptionTaskExecution = l_EntityWrapper.CastAs(Of PastScheduledSubscriptionTaskExecution)()

                                            Dim l_DeleteResult As RepositoryOperationResult = m_Repository.DeleteEntity(l_PastScheduledSubscriptionTaskExecution)

                                            If Not l_DeleteResult.Success Then Throw New Exception($"Error deleting {l_PastScheduledSubscriptionTaskExecution.TypeName} - {l_DeleteResult.ValidationResult}")

                                            l_DeletedEntityCount += 1
                                            l_DeletedEntitiesCount += 1

                                            l_LogToConsole($"{l_PastScheduledSubscriptionTaskExecution.StartDateTimeUtc} - {l_PastScheduledSubscriptionTaskExecution.Id.ToString} - {l_PastScheduledSubscriptionTaskExecution.TypeName} - deleted")

                                        Else

                                            ' Any other execution type is left in place and
                                            ' counted as skipped.
                                            l_LogToConsole($"{l_EntityWrapper.StartDateTimeUtc} - {l_EntityWrapper.Id.ToString} - {l_EntityWrapper.TypeName} - Skipped")

                                            l_SkippedCount += 1

                                        End If

                                    End If

                                End If

                            End If

                        End If

                    Catch ex As Exception

                        ' Catching per entity keeps one bad entity from ending the run; the full
                        ' exception text is written even in reduced-logging mode.
                        l_ErrorCount += 1
                        pWriteToConsoleFn($"Error processing {l_EntityWrapper.TypeName} ({l_EntityWrapper.Id}) - {ex}")

                    End Try

                    ' Cancellation is checked after each entity, so the entity in progress always
                    ' finishes first; the check after the page then ends the outer loop as well.
                    If pCancellationTokenSource.IsCancellationRequested Then Exit For

                    ' Mod binds before = and And, so this reads: reduced logging is on and the
                    ' examined count is a multiple of 250, for example after entities 250, 500 and
                    ' 750.
                    If pUseReducedLogging And l_DeletedReportDocumentsCount Mod 250 = 0 Then
                        pWriteToConsoleFn($"Processed {l_DeletedReportDocumentsCount}/{l_TotalEntityCount}. {l_DeletedEntitiesCount} {NameOf(PastTaskExecution)} entities deleted (plus {l_DeletedReportDocumentCount} report documents), {l_SkippedCount} skipped, {l_ErrorCount} errors")
                    End If

                    ' Example: pLimit = 100 ends the page once the 100th execution or request has
                    ' been deleted, while pLimit = 0 ends after the first entity examined, since 0
                    ' >= 0 holds at once.
                    If pLimit > -1 And l_DeletedEntitiesCount >= pLimit Then Exit For

                Next

                ' Leaving here skips the limit message below.
                If pCancellationTokenSource.IsCancellationRequested Then Exit Do

                ' The test is repeated because the inner Exit For leaves only the page loop.
                If pLimit > -1 And l_DeletedEntitiesCount >= pLimit Then

                    pWriteToConsoleFn($"{l_DeletedEntitiesCount} {NameOf(PastTaskExecution)} entities have been deleted. Exiting as limit set to {pLimit}")

                    Exit Do

                End If

            Loop

            ' Written on every way out of the loop. If no entity was ever returned, both dates
            ' still show DateTime.MinValue.
            pWriteToConsoleFn($"{l_DeletedEntityCount} entities (including {l_DeletedReportDocumentCount} report documents) deleted between {l_MinDate} and {l_MaxDate}, {l_SkippedCount} Skipped. {l_ErrorCount} errors.")

        End Sub

        ''' <summary>
        ''' Clears CustomActions from every CreateReportDocumentsRequest that has been processed and
        ''' holds at least one action, saving each change unless pDryRun is True, and optimises the
        ''' repository after a real run.
        ''' </summary>
        Public Sub RemoveExpiredContent(pDryRun As Boolean, pWriteToConsoleFn As Action(Of String))

            pWriteToConsoleFn.Invoke("Querying for entities to update. This may take some time on large repositories.")

            ' All requests are loaded at once before the loop, which is why the start message
            ' warns about time on large repositories.
            Dim l_Entities As EntityList(Of CreateReportDocumentsRequest) = m_Repository.QueryEntities(Of CreateReportDocumentsRequest)()
            Dim l_TotalCount As Integer = l_Entities.Count
            Dim l_UpdatedEntityCount As Integer = 0
            Dim l_ErrorCount As Integer = 0
            Dim l_EntityCounter As Integer = 0
            Dim l_ReportDocumentContentExpirationActionsRemovedCount As Integer = 0

            pWriteToConsoleFn($"{l_TotalCount} {NameOf(CreateReportDocumentsRequest)} entities found.")

            For Each l_Entity As CreateReportDocumentsRequest In l_Entities

                Dim l_ReportDocumentContentExpirationActionsCount As Integer = l_Entity.CustomActions.Count
                l_ReportDocumentContentExpirationActionsRemovedCount += l_ReportDocumentContentExpirationActionsCount

                ' Both conditions must hold: unprocessed requests keep their actions, and requests
                ' without actions need no change.
                If l_ReportDocumentContentExpirationActionsCount > 0 And l_Entity.HasBeenProcessed Then

                    ' The list is cleared in memory even in a dry run; only PersistEntity is
                    ' skipped, and this method does not save the entity later.
                    l_Entity.CustomActions.Clear()
                    l_UpdatedEntityCount += 1

                    If Not pDryRun Then

                        Dim l_Result As RepositoryOperationResult = m_Repository.PersistEntity(l_Entity)

                        ' A failed save is counted and reported, and the loop moves on to the next
                        ' entity.
                        If Not l_Result.Success Then
                            l_ErrorCount += 1
                            pWriteToConsoleFn.Invoke($"[{l_EntityCounter}/{l_TotalCount}] Error saving {l_Entity.Id}")
                        Else
                            pWriteToConsoleFn.Invoke($"[{l_EntityCounter}/{l_TotalCount}] Removed {l_ReportDocumentContentExpirationActionsCount} actions from {l_Entity.Id}")
                        End If

                    Else

                        pWriteToConsoleFn.Invoke($"[{l_EntityCounter}/{l_TotalCount}] Skipping update of {l_Entity.Id} (dryRun=true)")

                    End If

                End If

                ' Incremented after the messages, so the progress tags are 0-based: the first
                ' entity prints [0/N] and the last [N-1/N].
                l_EntityCounter += 1

            Next

            If pDryRun Then
                pWriteToConsoleFn.Invoke($"Would have updated {l_UpdatedEntityCount} out of {l_TotalCount} entities ({l_ReportDocumentContentExpirationActionsRemovedCount} actions removed in total). Skipped as dryRun=true.")
            Else
                pWriteToConsoleFn.Invoke($"Updated {l_UpdatedEntityCount} out of {l_TotalCount} entities ({l_ReportDocumentContentExpirationActionsRemovedCount} actions removed in total). Will now optimise repository.")
                ' Optimisation runs only after a real run, whatever the error count.
                m_Repository.Optimize()
                pWriteToConsoleFn.Invoke($"Optimise repository complete.")
            End If

        End Sub

        ''' <summary>
        ''' Builds one row per past task execution, newest first and at most 500, with a summary of
        ''' its log and, for report-document requests, the count and total size of document
        ''' contents. pMaxAgeInDays above 0 keeps executions started at or after the local current
        ''' time minus that many days, and pMaxNumberOfLogLines above 0 keeps only that many of the
        ''' newest log lines per execution.
        ''' </summary>
        Public Function GetExecutionLogEntries(pMaxAgeInDays As Integer, pMaxNumberOfLogLines As Integer, pFormat As String) As System.Data.DataTable

            Dim l_PastTaskExecutionConditions As New List(Of EntityQueryComponent)
            l_PastTaskExecutionConditions.Add(New EntityPropertyQueryOrderBy("StartDateTimeUtc", EntityQuerySortOrder.Descending))
            l_PastTaskExecutionConditions.Add(New EntityQueryLimit(500))

            If pMaxAgeInDays > 0 Then

                Dim l_Now As DateTime = DateTime.Now
                Dim l_MaxAge As DateTime = l_Now.AddDays(-pMaxAgeInDays)

                l_PastTaskExecutionConditions.Add(New EntityPropertyQueryCondition("StartDateTimeUtc", EntityPropertyQueryOperator.GreaterThanOrEquals, l_MaxAge.Ticks))

            End If

            Dim l_Entities As EntityList(Of PastTaskExecution) = m_Repository.QueryEntities(Of PastTaskExecution)(l_PastTaskExecutionConditions.ToArray)
            Dim l_TaskExecutions As New System.Data.DataTable
            l_TaskExecutions.Columns.Add("Type", GetType(String))
            l_TaskExecutions.Columns.Add("Id", GetType(String))
            l_TaskExecutions.Columns.Add("Result", GetType(String))
            l_TaskExecutions.Columns.Add("MadVersion", GetType(String))
            l_TaskExecutions.Columns.Add("WorkspaceName", GetType(String))
            l_TaskExecutions.Columns.Add("TaskId", GetType(String))
            l_TaskExecutions.Columns.Add("TaskName", GetType(String))
            l_TaskExecutions.Columns.Add("StartDateTimeUtc", GetType(DateTime))
            l_TaskExecutions.Columns.Add("EndDateTimeUtc", GetType(DateTime))
            l_TaskExecutions.Columns.Add("StartTimeUnix", GetType(Long))
            l_TaskExecutions.Columns.Add("EndTimeUnix", GetType(Long))
            l_TaskExecutions.Columns.Add("Duration", GetType(TimeSpan))
            l_TaskExecutions.Columns.Add("DurationSeconds", GetType(Integer))
            l_TaskExecutions.Columns.Add("DurationMilliseconds", GetType(Integer))
            l_TaskExecutions.Columns.Add("JobNumber", GetType(Int16))
            l_TaskExecutions.Columns.Add("DatasourceName", GetType(String))
            l_TaskExecutions.Columns.Add("ReportName", GetType(String))
            l_TaskExecutions.Columns.Add("RequestType", GetType(String))
            ' AllowDBNull is set so that executions without report documents get empty cells
            ' instead of zeros.
            l_TaskExecutions.Columns.Add("ReportDocumentContentCount", GetType(Integer)).AllowDBNull = True
            l_TaskExecutions.Columns.Add("ReportDocumentContentSize", GetType(Long)).AllowDBNull = True
            l_TaskExecutions.Columns.Add("LogTypes", GetType(String))
            l_TaskExecutions.Columns.Add("LogItemCount", GetType(Integer))
            l_TaskExecutions.Columns.Add("StackTraceCount", GetType(Integer))
            ' Object column, so that either a LogLine array or a text block can be stored in it.
            l_TaskExecutions.Columns.Add("Logs", GetType([Object]))

            ' Messages are localised through one English dictionary that is created once for all
            ' executions.
            Dim l_LanguageDictionary As New LanguageDictionary("en", True)

            For Each l_TaskExecution As PastTaskExecution In l_Entities

                Dim _Logs As New List(Of LogLine)
                Dim _Types As New List(Of String)
                Dim _StackTraces As New List(Of String)

                Dim _Index As Integer = 0
                ' _Index counts every entry, so after the loop it equals the full log length;
                ' LogItemCount receives this number even when the lines are trimmed below.
                For Each _LogEntry As ExecutionLogEntry In l_TaskExecution.Log.GetEntries
                    _Index += 1
                    Dim l_Notification As Notification = _LogEntry.Notification

                    Dim l_LogMessage As String = String.Empty
                    ' Bold tags are removed from the localised text, and any other markup is kept.
                    l_LogMessage = l_Notification.Message.GetLocalizedText(l_LanguageDictionary).Replace("<b>", "").Replace("</b>", "")

                    ' Distinct below removes any duplicate type names that this check lets
                    ' through.
                    If Not _Types.Contains(l_Notification.Type) Then _Types.Add(l_Notification.Type.ToString())
                    If l_Notification.HasStackTrace Then _StackTraces.Add(l_Notification.StackTrace)

                    _Logs.Add(New LogLine() With {
                     .Index = _Index,
                     .Type = l_Notification.Type.ToString(),
                     .Timestamp = _LogEntry.DateTimeOfOccurrenceUtc,
                     .TimestampUnix = New DateTimeOffset(_LogEntry.DateTimeOfOccurrenceUtc).ToUnixTimeSeconds,
                     .Message = l_LogMessage,
                     .HasAdditionalInformation = l_Notification.HasAdditionalInformation,
                     .AdditionalInformation = l_Notification.AdditionalInformation,
                     .HasStackTrace = l_Notification.HasStackTrace,
                     .StackTrace = l_Notification.StackTrace
                     })

                Next

                ' Reverse, Take, Reverse keeps the newest entries in their original order.
                ' Example: with 10 entries and a maximum of 3, entries 8, 9 and 10 remain, still
                ' numbered 8, 9 and 10.
                If pMaxNumberOfLogLines > 0 AndAlso _Logs.Count > pMaxNumberOfLogLines Then
                    _Logs.Reverse()
                    _Logs = _Logs.Take(pMaxNumberOfLogLines).ToList()
                    _Logs.Reverse()
                End If

                ' The sorted names are later joined with commas into LogTypes.
                _Types = _Types.Distinct.ToList()
                _Types.Sort()

                ' -1 marks an execution without a job number.
                Dim _JobNumber As Int16 = -1
                If l_TaskExecution.HasJobNumber Then _JobNumber = l_TaskExecution.JobNumber

                Dim _JsonTask As [Object] = Nothing

                ' Only the exact strings json and ndjson keep the objects; any other pFormat,
                ' including differently cased text, gets the text block.
                If pFormat = "json" Or pFormat = "ndjson" Then
                    _JsonTask = _Logs.ToArray
                Else
                    Dim _JsonTaskStr As String = String.Join(Environment.NewLine, _Logs.Select(Function(o As LogLine)
                                                                                                   Dim l_Line As String = String.Empty
                                                                                                   ' Text form per entry: '[index] timestamp: type -
                                                                                                   ' message', followed by optional 'Additional
                                                                                                   ' Information' and 'Stack Trace' lines; entries are
                                                                                                   ' separated by Environment.NewLine.
                                                                                                   l_Line = String.Format("[{0}] {1}: {2} - {3}", o.Index, o.Timestamp, o.Type, o.Message)
                                                                                                   If o.HasAdditionalInformation Then
                                                                                                       l_Line = l_Line & Environment.NewLine & String.Format("Additional Information: {0}", o.AdditionalInformation)
                                                                                                   End If
                                                                                                   If o.HasStackTrace Then
                                                                                                       l_Line = l_Line & Environment.NewLine & String.Format("Stack Trace: {0}", o.StackTrace)
                                                                                                   End If
                                                                                                   Return l_Line
                                                                                               End Function))
                    _JsonTask = _JsonTaskStr
                End If

                ' Both stay Nothing unless the execution is a requested one for report documents,
                ' which sets them to 0 before counting.
                Dim _ReportDocumentContentCount As Integer? = Nothing
                Dim _ReportDocumentContentSize As Long? = Nothing
                Dim _RequestType As String = String.Empty
                If l_TaskExecution.GetType() = GetType(PastRequestedTaskExecution) Then
                    Dim l_RequestedTaskExecution As PastRequestedTaskExecution = l_TaskExecution.CastAs(Of PastRequestedTaskExecution)()
                    _RequestType = l_RequestedTaskExecution.Request.TypeName
                    If l_RequestedTaskExecution.Request.GetType = GetType(CreateReportDocumentRequest) Then
                        _ReportDocumentContentCount = 0
                        _ReportDocumentContentSize = 0

                        Dim l_CreateReportDocumentRequest As CreateReportDocumentRequest = l_RequestedTaskExecution.Request.CastAs(Of CreateReportDocumentRequest)

                        ' A missing document, or one whose Content is Nothing, leaves the count
                        ' and size at 0.
                        If l_CreateReportDocumentRequest.ReportDocument IsNot Nothing Then
                            If l_CreateReportDocumentRequest.ReportDocument.Content IsNot Nothing Then
                                _ReportDocumentContentSize = l_CreateReportDocumentRequest.ReportDocument.Content.Length
                                _ReportDocumentContentCount = 1
                            End If
                        End If
                    ElseIf l_RequestedTaskExecution.Request.GetType = GetType(CreateReportDocumentsRequest) Then
                        _ReportDocumentContentCount = 0
                        _ReportDocumentContentSize = 0

                        Dim l_CreateReportDocumentRequest As CreateReportDocumentsRequest = l_RequestedTaskExecution.Request.CastAs(Of CreateReportDocumentsRequest)

                        ' Only documents with content are counted, and the Length of each content
                        ' is added to the size.
                        For Each l_ReportDocument As ReportDocument In l_CreateReportDocumentRequest.ReportDocuments
                            If l_ReportDocument.Content IsNot Nothing Then
                                _ReportDocumentContentSize += l_ReportDocument.Content.Length
                                _ReportDocumentContentCount += 1
                            End If
                        Next

                    End If
                End If

                ' Values must follow the column order above. The Duration totals are Doubles,
                ' which the DataTable converts to the Integer columns. StartTimeUnix and
                ' EndTimeUnix go through DateTimeOffset, which applies the local offset unless the
                ' DateTime's Kind is UTC.
                l_TaskExecutions.Rows.Add(l_TaskExecution.GetType().Name,
                                              l_TaskExecution.Id.ToString(),
                                              l_TaskExecution.Result,
                                              l_TaskExecution.MadVersion,
                                              l_TaskExecution?.Workspace?.Name,
                                              l_TaskExecution?.Task?.Id.ToString,
                                              l_TaskExecution?.Task?.Name,
                                              l_TaskExecution.StartDateTimeUtc,
                                              l_TaskExecution.EndDateTimeUtc,
                                              New DateTimeOffset(l_TaskExecution.StartDateTimeUtc).ToUnixTimeSeconds(),
                                              New DateTimeOffset(l_TaskExecution.EndDateTimeUtc).ToUnixTimeSeconds(),
                                              l_TaskExecution.Duration,
                                              l_TaskExecution.Duration.TotalSeconds,
                                              l_TaskExecution.Duration.TotalMilliseconds,
                                              _JobNumber,
                                              l_TaskExecution?.Datasource?.Name,
                                              l_TaskExecution?.Report?.Name,
                                              _RequestType,
                                              _ReportDocumentContentCount,
                                              _ReportDocumentContentSize,
                                              String.Join(",", _Types),
                                              _Index,
                                              _StackTraces.Count,
                                              _JsonTask)

            Next

            Return l_TaskExecutions

        End Function

        ''' <summary>
        ''' Creates a user with custom credentials, as an API user when pIsApiUser is True and as an
        ''' administrator otherwise, and returns the username and the plain password. A blank or
        ''' whitespace username becomes a fixed temporary name, and an empty password becomes a
        ''' random 24-character alphanumeric string, while a whitespace-only password is kept as
        ''' given.
        ''' </summary>
        Public Function CreateUser(pIsApiUser As Boolean, Optional pUsername As String = "", Optional pPassword As String = "") As Tuple(Of String, String)

            Dim l_Username As String = pUsername
            Dim l_Password As String = pPassword

            If String.IsNullOrWhiteSpace(l_Username) Then l_Username = "___temp_user_delete"
            If String.IsNullOrEmpty(l_Password) Then l_Password = CryptographySupporter.CreateRandomAlphaNumericString(24)

            Dim l_InstanceConfiguration As InstanceConfiguration = m_Repository.QueryEntities(Of InstanceConfiguration).FirstOrDefault()

            ' Repositories whose edition text is saas in any letter case are refused before any
            ' user is built.
            If l_InstanceConfiguration.Edition.ToString.ToLower = "saas" Then
                Throw New Exception("Not supported for saas repos.")
            End If

            Dim l_User As New User
            l_User.Name = l_Username
            ' The first Language entity becomes the user's language; First throws when the
            ' repository has none.
            l_User.Language = m_Repository.QueryEntities(Of Language).First()
            l_User.HasCustomCredentials = True
            l_User.CustomUsername = l_Username
            ' Only the encrypted form is stored on the entity, and the returned tuple is the only
            ' place a generated password appears.
            l_User.CustomPassword = EncryptedString.FromPlainText(l_Password)
            If pIsApiUser Then
                l_User.Type = UserType.ApiUser
            Else
                l_User.Type = UserType.Administrator
            End If

            Dim l_Result As RepositoryOperationResult = m_Repository.PersistEntity(l_User)
            ' A validation failure surfaces as an exception carrying the validation result.
            If l_Result.Success = False Then Throw New Exception($"Error creating user - {l_Result.ValidationResult}")

            Return New Tuple(Of String, String)(l_Username, l_Password)

        End Function

        ''' <summary>
        ''' Replaces the stored client secret on every Microsoft 365 Outlook e-mail server whose
        ''' ClientId equals pClientId exactly, so several servers sharing that ID are all updated.
        ''' Failed saves are reported through pLogger rather than thrown.
        ''' </summary>
        Public Sub UpdateOffice365Credentials(pClientId As String, pClientSecret As String, pLogger As Action(Of String))

            Dim wasFound As Boolean = False

            ' Both values are checked before any entity is read, so blank input changes nothing.
            If String.IsNullOrWhiteSpace(pClientId) Then Throw New Exception("Client ID cannot be empty")
            If String.IsNullOrWhiteSpace(pClientSecret) Then Throw New Exception("Client secret cannot be empty")

            For Each l_Entity As Microsoft365OutlookEMailServer In m_Repository.QueryEntities(Of Microsoft365OutlookEMailServer)()
                If l_Entity.ClientId = pClientId Then
                    wasFound = True

                    ' Compares decrypted plain text, so a server that already holds this secret is
                    ' not written again.
                    If l_Entity.ClientSecret.PlainText <> pClientSecret Then
                        l_Entity.ClientSecret = EncryptedString.FromPlainText(pClientSecret)
                        Dim l_Result As RepositoryOperationResult = m_Repository.PersistEntity(l_Entity)
                        If l_Result.Success Then
                            pLogger.Invoke($"Updated ClientSecret for {l_Entity.Id}")
                        Else
                            pLogger.Invoke($"Error updating ClientSecret for {l_Entity.Id} ({l_Result.ValidationResult}")
                        End If
                    Else
                        pLogger.Invoke($"ClientSecret for {l_Entity.Id} already set to this secret")
                    End If
                End If
            Next

            ' Reported once after all servers have been checked, only when none matched the client
            ' ID.
            If Not wasFound Then pLogger.Invoke($"No {NameOf(Microsoft365OutlookEMailServer)} entities found with client ID {pClientId}")

        End Sub

        ''' <summary>
        ''' Lists all users ordered by Name. Each user's TimeZone must be set, since its Id,
        ''' StandardName and DisplayName are read directly, while IdentityProvider may be Nothing.
        ''' </summary>
        Public Function GetUsers() As System.Data.DataTable

            Dim l_Entities As EntityList(Of User) = m_Repository.QueryEntities(Of User)()
            Dim l_Result As New System.Data.DataTable
            l_Result.Columns.Add("CustomUsername", GetType(String))
            l_Result.Columns.Add("Name", GetType(String))
            l_Result.Columns.Add("Type", GetType(String))
            l_Result.Columns.Add("Timezone_Id", GetType(String))
            l_Result.Columns.Add("Timezone_StandardName", GetType(String))
            l_Result.Columns.Add("Timezone_DisplayName", GetType(String))
            l_Result.Columns.Add("HasCustomCredentials", GetType(Boolean))
            l_Result.Columns.Add("HasWindowsAccount", GetType(Boolean))
            l_Result.Columns.Add("WindowsAccountName", GetType(String))
            l_Result.Columns.Add("IdentityProviderName", GetType(String))

            For Each l_User As User In l_Entities.OrderBy(Function(u As User) u.Name)

                l_Result.Rows.Add(l_User.CustomUsername,
                                  l_User.Name,
                                  l_User.Type,
                                  l_User.TimeZone.Id,
                                  l_User.TimeZone.StandardName,
                                  l_User.TimeZone.DisplayName,
                                  l_User.HasCustomCredentials,
                                  l_User.HasWindowsAccount,
                                  l_User.WindowsAccountName,
                                  l_User.IdentityProvider?.Name)
            Next

            Return l_Result

        End Function

        ''' <summary>
        ''' Sets CallbackUrlFolder on the one Azure AD user directory with the given Id. pId must be
        ''' valid Guid text, otherwise Guid.Parse throws FormatException; it is parsed again for
        ''' each directory inside the query.
        ''' </summary>
        Public Sub UpdateCallbackUrl(pId As String, pUrl As String)

            Dim l_Ents = From o In m_Repository.QueryEntities(Of UserDirectory).ToList
                         Where o.Id = Guid.Parse(pId)
                         Select o

            ' The query is deferred and runs again for Count and for Single; zero or several
            ' matches both raise an exception that states the count found.
            If l_Ents.Count <> 1 Then
                Throw New Exception($"Expected single {NameOf(UserDirectory)} with Id '{pId}' but found {l_Ents.Count}")
            End If

            Dim l_Entity As UserDirectory = l_Ents.Single()

            ' A matching directory of any other type raises an exception naming its runtime type.
            Dim l_AzureAdUserDirectory As AzureAdUserDirectory = TryCast(l_Entity, AzureAdUserDirectory)

            If l_AzureAdUserDirectory Is Nothing Then
                Throw New Exception($"Expected a {NameOf(AzureAdUserDirectory)} but found {l_Entity.GetType()}")
            End If

            l_AzureAdUserDirectory.CallbackUrlFolder = pUrl

            Dim l_Result As RepositoryOperationResult = m_Repository.PersistEntity(l_AzureAdUserDirectory)
            If l_Result.Success = False Then Throw New Exception($"Error updating callback URL - {l_Result.ValidationResult}")

        End Sub

        ''' <summary>
        ''' Renames the identity provider with the given Id. The new name must consist only of ASCII
        ''' letters and digits: 'Sso2' passes, while 'my-idp' or an empty string fail. The Id lookup
        ''' runs first, so an unknown Id is reported before an invalid name.
        ''' </summary>
        Public Sub RenameIdentityProvider(pId As String, pNewName As String)

            Dim l_Ents = From o In m_Repository.QueryEntities(Of IdentityProvider).ToList
                         Where o.Id = Guid.Parse(pId)
                         Select o

            If l_Ents.Count <> 1 Then
                Throw New Exception($"Expected single {NameOf(IdentityProvider)} with Id '{pId}' but found {l_Ents.Count}")
            End If

            Dim l_Entity As IdentityProvider = l_Ents.Single()

            If Not Regex.IsMatch(pNewName, "^[a-zA-Z0-9]+$") Then
                Throw New Exception("Name must be alphanumeric.")
            End If

            l_Entity.Name = pNewName

            m_Repository.PersistEntity(l_Entity)

        End Sub

        ''' <summary>
        ''' Lists every user directory. CallbackUrlFolder is filled only for Azure AD directories
        ''' and is an empty string for the others.
        ''' </summary>
        Public Function GetUserDirectories() As System.Data.DataTable

            Dim l_Entities As EntityList(Of UserDirectory) = m_Repository.QueryEntities(Of UserDirectory)()
            Dim l_Result As New System.Data.DataTable
            l_Result.Columns.Add("Id", GetType(String))
            l_Result.Columns.Add("Name", GetType(String))
            l_Result.Columns.Add("TypeName", GetType(String))
            l_Result.Columns.Add("CallbackUrlFolder", GetType(String))

            For Each l_Entity As UserDirectory In l_Entities
                Dim callbackUrlFolder As String = ""
                Dim l_AzureAdUserDirectory As AzureAdUserDirectory = TryCast(l_Entity, AzureAdUserDirectory)
                If l_AzureAdUserDirectory IsNot Nothing Then
                    callbackUrlFolder = l_AzureAdUserDirectory.CallbackUrlFolder
                End If
                l_Result.Rows.Add(l_Entity.Id, l_Entity.Name, l_Entity.TypeName, callbackUrlFolder)
            Next

            Return l_Result

        End Function

        ''' <summary>
        ''' Lists the service endpoints of the first ServerConfiguration. The callback folder comes
        ''' from the endpoint's identity provider, and an Azure AD user directory on the endpoint,
        ''' when there is one, overrides it.
        ''' </summary>
        Public Function GetEndpoints() As System.Data.DataTable

            Dim l_ServerConfiguration As ServerConfiguration = m_Repository.QueryEntities(Of ServerConfiguration).First()
            Dim l_Result As New System.Data.DataTable
            l_Result.Columns.Add("AuthenticationMethod", GetType(String))
            l_Result.Columns.Add("UrlFolder", GetType(String))
            l_Result.Columns.Add("ServiceTypeName", GetType(String))
            l_Result.Columns.Add("AuthenticationIdentityProvider", GetType(String))
            l_Result.Columns.Add("IdentityProviderName", GetType(String))
            l_Result.Columns.Add("GetCallbackUrlFolder", GetType(String))

            For Each l_Entity As ServiceEndpoint In l_ServerConfiguration.ServiceEndpoints

                Dim callbackUrlFolder As String = ""
                Dim identityProviderName As String = ""

                ' An exception while reading these values is swallowed after a debugger break, and
                ' the row is still added with whatever values were gathered before it.
                Try
                    Dim identityProvider As IdentityProvider = l_Entity.AuthenticationIdentityProvider

                    If identityProvider IsNot Nothing Then
                        callbackUrlFolder = identityProvider.GetCallbackUrlFolder()
                        identityProviderName = identityProvider.Name
                    End If

                    Dim azureUserDirectory As AzureAdUserDirectory = TryCast(l_Entity.AuthenticationUserDirectory, AzureAdUserDirectory)
                    If azureUserDirectory IsNot Nothing Then
                        callbackUrlFolder = azureUserDirectory.CallbackUrlFolder
                    End If
                Catch ex As Exception
                    Debugger.Break()
                End Try

                ' AuthenticationIdentityProvider is read again here, outside the Try, to get its
                ' TypeName.
                l_Result.Rows.Add(l_Entity.AuthenticationMethod,
                                  l_Entity.UrlFolder,
                                  l_Entity.ServiceTypeName,
                                  l_Entity.AuthenticationIdentityProvider?.TypeName,
                                  identityProviderName,
                                  callbackUrlFolder)

            Next

            Return l_Result

        End Function

        ''' <summary>
        ''' One row per identity provider with its Id as text, its name and its type name.
        ''' </summary>
        Public Function GetIdentityProviders() As System.Data.DataTable

            Dim l_Entities As EntityList(Of IdentityProvider) = m_Repository.QueryEntities(Of IdentityProvider)()
            Dim l_Result As New System.Data.DataTable
            l_Result.Columns.Add("Id", GetType(String))
            l_Result.Columns.Add("Name", GetType(String))
            l_Result.Columns.Add("Type", GetType(String))

            For Each l_IdentityProvider As IdentityProvider In l_Entities

                l_Result.Rows.Add(l_IdentityProvider.Id.ToString(),
                                  l_IdentityProvider.Name,
                                  l_IdentityProvider.TypeName)
            Next

            Return l_Result

        End Function

        ''' <summary>
        ''' One row per task, ordered by the text of its workspace followed by its name, listing
        ''' every action including those nested inside container actions.
        ''' </summary>
        Public Function GetTasks() As System.Data.DataTable

            Dim l_Result As New System.Data.DataTable
            l_Result.Columns.Add("WorkspaceName", GetType(String))
            l_Result.Columns.Add("WorkspaceId", GetType(String))
            l_Result.Columns.Add("TaskName", GetType(String))
            l_Result.Columns.Add("TaskId", GetType(String))
            l_Result.Columns.Add("LastExecutionDateTimeUtc", GetType(DateTime))
            l_Result.Columns.Add("EnableParallelization", GetType(Boolean))
            l_Result.Columns.Add("ParameterCount", GetType(Integer))
            l_Result.Columns.Add("ActionCount", GetType(Integer))
            l_Result.Columns.Add("Actions", GetType(String))

            For Each l_Task As Task In m_Repository.QueryEntities(Of Task).OrderBy(Function(pTask As Task) $"{pTask.Workspace}{pTask.Name}")

                Dim actionNames As New List(Of String)

                ' The lambda calls itself through getActions for each ContainerAction; this works
                ' because the variable is assigned before the first Invoke. Example: actions A, a
                ' container holding B and C, then D give A, the container, B, C, D, and an
                ' ActionCount of 5, the container itself included.
                Dim getActions As Action(Of EntityList(Of Entities.Action)) =
                Sub(pActions As EntityList(Of Entities.Action))

                    For Each l_Action As Entities.Action In pActions

                        actionNames.Add(l_Action.TypeName)

                        If TypeOf l_Action Is ContainerAction Then
                            getActions.Invoke(CType(l_Action, ContainerAction).Actions)
                        End If

                    Next

                End Sub

                getActions.Invoke(l_Task.Actions)

                ' LastExecutionDateTimeUtc.Value needs a value; a task without one makes this line
                ' throw InvalidOperationException.
                l_Result.Rows.Add(l_Task.Workspace.Name,
                                  l_Task.Workspace.Id,
                                  l_Task.Name,
                                  l_Task.Id,
                                  l_Task.LastExecutionDateTimeUtc.Value,
                                  l_Task.EnableParallelization,
                                  l_Task.Parameters.Count,
                                  actionNames.Count,
                                  String.Join(",", actionNames))

            Next

            Return l_Result

        End Function

        ''' <summary>
        ''' One row per execution plan, so a task with three plans gives three rows and a task with
        ''' none gives no row; tasks are ordered as in GetTasks.
        ''' </summary>
        Public Function GetExecutionPlans() As System.Data.DataTable

            Dim l_Result As New System.Data.DataTable
            l_Result.Columns.Add("WorkspaceName", GetType(String))
            l_Result.Columns.Add("WorkspaceId", GetType(String))
            l_Result.Columns.Add("TaskName", GetType(String))
            l_Result.Columns.Add("TaskId", GetType(String))
            l_Result.Columns.Add("IsActive", GetType(Boolean))
            l_Result.Columns.Add("TimeZone_Id", GetType(String))
            l_Result.Columns.Add("TimeZone_StandardName", GetType(String))
            l_Result.Columns.Add("TimeZone_DisplayName", GetType(String))

            For Each l_Task As Task In m_Repository.QueryEntities(Of Task).OrderBy(Function(pTask As Task) $"{pTask.Workspace}{pTask.Name}")

                For Each l_ExecutionPlan As ExecutionPlan In l_Task.ExecutionPlans

                    l_Result.Rows.Add(l_Task.Workspace.Name,
                                          l_Task.Workspace.Id,
                                          l_Task.Name,
                                          l_Task.Id,
                                          l_ExecutionPlan.IsActive,
                                          l_ExecutionPlan.TimeZone.Id,
                                          l_ExecutionPlan.TimeZone.StandardName,
                                          l_ExecutionPlan.TimeZone.DisplayName)

                Next

            Next

            Return l_Result

        End Function

        ''' <summary>
        ''' Every datasource must have a Workspace, since its Name is read directly.
        ''' </summary>
        Public Function GetDatasources() As System.Data.DataTable

            Dim l_Entities As EntityList(Of Datasource) = m_Repository.QueryEntities(Of Datasource)()
            Dim l_Result As New System.Data.DataTable
            l_Result.Columns.Add("Id", GetType(String))
            l_Result.Columns.Add("TypeName", GetType(String))
            l_Result.Columns.Add("WorkspaceName", GetType(String))
            l_Result.Columns.Add("Name", GetType(String))

            For Each l_Datasource As Datasource In l_Entities

                l_Result.Rows.Add(l_Datasource.Id, l_Datasource.TypeName, l_Datasource.Workspace.Name, l_Datasource.Name)
            Next

            Return l_Result

        End Function

        ''' <summary>
        ''' Reports only the runtime type name and whether sender and reply-to addresses are set,
        ''' never the addresses themselves.
        ''' </summary>
        Public Function GetEmailServers() As System.Data.DataTable

            Dim l_Result As New System.Data.DataTable
            l_Result.Columns.Add("Type", GetType(String))
            l_Result.Columns.Add("HasSenderEMailAddress", GetType(Boolean))
            l_Result.Columns.Add("HasReplyToEMailAddress", GetType(Boolean))

            For Each l_EMailServer As EMailServer In m_Repository.QueryEntities(Of EMailServer)()

                l_Result.Rows.Add(l_EMailServer.GetType().Name, Not String.IsNullOrEmpty(l_EMailServer.SenderEMailAddress), Not String.IsNullOrEmpty(l_EMailServer.ReplyToEMailAddress))

            Next

            Return l_Result

        End Function

        ''' <summary>
        ''' One row per report with its workspace name; every report must have a Workspace.
        ''' </summary>
        Public Function GetReports() As System.Data.DataTable

            Dim l_Result As New System.Data.DataTable
            l_Result.Columns.Add("Id", GetType(String))
            l_Result.Columns.Add("TypeName", GetType(String))
            l_Result.Columns.Add("WorkspaceName", GetType(String))
            l_Result.Columns.Add("Name", GetType(String))

            For Each l_Report As Report In m_Repository.QueryEntities(Of Report)()

                l_Result.Rows.Add(l_Report.Id, l_Report.TypeName, l_Report.Workspace.Name, l_Report.Name)

            Next

            Return l_Result

        End Function

        ''' <summary>
        ''' DaysUntilExpiry is the span from midnight today to the expiration, rounded by CInt to
        ''' the nearest whole number with ties going to even. An expiration at noon ten days ahead
        ''' gives 10.5 and so 10, one at noon eleven days ahead gives 11.5 and so 12, and past
        ''' expirations give negative numbers.
        ''' </summary>
        Public Function GetLibraryReportDocuments() As System.Data.DataTable

            Dim l_Result As New System.Data.DataTable
            l_Result.Columns.Add("Id", GetType(String))
            l_Result.Columns.Add("WorkspaceName", GetType(String))
            l_Result.Columns.Add("FileType", GetType(String))
            l_Result.Columns.Add("OriginName", GetType(String))
            l_Result.Columns.Add("Title", GetType(String))
            l_Result.Columns.Add("CreationDateTimeUtc", GetType(DateTime))
            l_Result.Columns.Add("ExpirationDateTimeUtc", GetType(DateTime))
            l_Result.Columns.Add("DaysUntilExpiry", GetType(Integer))

            For Each l_LibraryReportDocument As LibraryReportDocument In m_Repository.QueryEntities(Of LibraryReportDocument)()

                l_Result.Rows.Add(l_LibraryReportDocument.Id, l_LibraryReportDocument.Workspace.Name, l_LibraryReportDocument.FileType.ToString(), l_LibraryReportDocument.OriginName, l_LibraryReportDocument.Title, l_LibraryReportDocument.CreationDateTimeUtc, l_LibraryReportDocument.ExpirationDateTimeUtc, CInt((l_LibraryReportDocument.ExpirationDateTimeUtc - Date.Today).TotalDays))

            Next

            Return l_Result

        End Function

        ''' <summary>
        ''' Sets a new expiration on the library document found by its Guid; pId must parse as a
        ''' Guid, and pDate is stored as given.
        ''' </summary>
        Public Sub UpdateLibraryReportDocumentExpiry(pId As String, pDate As Date)

            Dim l_LibraryReportDocument As LibraryReportDocument = m_Repository.QueryEntity(Of LibraryReportDocument)(Guid.Parse(pId))
            l_LibraryReportDocument.ExpirationDateTimeUtc = pDate
            Dim l_Result As RepositoryOperationResult = m_Repository.PersistEntity(l_LibraryReportDocument)
            If l_Result.Success = False Then Throw New Exception($"Error updating library report document - {l_Result.ValidationResult}")

        End Sub

        ''' <summary>
        ''' Collects error, warning and failure-audit entries, that is every entry type other than
        ''' information, success audit and 0, from the Application and System logs, limited to
        ''' entries generated since the local current time minus pMaxAgeInDays.
        ''' </summary>
        Public Shared Function GetWindowsEventLogs(pMaxAgeInDays As Integer) As System.Data.DataTable

            Dim l_Result As New System.Data.DataTable
            l_Result.Columns.Add("LogName", GetType(String))
            l_Result.Columns.Add("Source", GetType(String))
            l_Result.Columns.Add("Timestamp", GetType(DateTime))
            l_Result.Columns.Add("TimestampUnix", GetType(Long))
            l_Result.Columns.Add("Type", GetType(String))
            l_Result.Columns.Add("Id", GetType(Long))
            l_Result.Columns.Add("Message", GetType(String))

            Dim l_EarliestDate As Date = Date.Now.AddDays(-pMaxAgeInDays)
            Dim l_LogNames As String() = {"Application", "System"}

            For Each l_LogName In l_LogNames

                Try

                    ' A SecurityException while opening or reading one log abandons only that log,
                    ' and the other is still read; other exceptions propagate.
                    Dim l_Log As New Diagnostics.EventLog(l_LogName)

                    ' Entries are walked from the last index backwards, and the walk stops at the
                    ' first entry older than the cutoff, so the result depends on the log storing
                    ' entries in time order.
                    For l_Index As Integer = l_Log.Entries.Count - 1 To 0 Step -1

                        Dim l_Entry As Diagnostics.EventLogEntry = l_Log.Entries.Item(l_Index)

                        If l_Entry.TimeGenerated < l_EarliestDate Then Exit For

                        If l_Entry.EntryType = EventLogEntryType.SuccessAudit OrElse l_Entry.EntryType = EventLogEntryType.Information OrElse l_Entry.EntryType = 0 Then Continue For

                        ' InstanceId fills the Id column.
                        l_Result.Rows.Add(l_LogName, l_Entry.Source, l_Entry.TimeGenerated, New DateTimeOffset(l_Entry.TimeGenerated).ToUnixTimeSeconds, l_Entry.EntryType.ToString(), l_Entry.InstanceId, l_Entry.Message)

                    Next

                Catch ex As System.Security.SecurityException
                    ' ignore caller that does not have sufficient permissions to get events
                End Try

            Next

            Return l_Result

        End Function

#End Region

        ''' <summary>
        ''' DataColumn whose data type is an object array, for cells that hold arrays of values.
        ''' </summary>
        Friend Class JsonArrayColumn

            Inherits System.Data.DataColumn

            Friend Sub New(pColumnName As String)

                MyBase.New()

                Me.DataType = GetType(Object())
                Me.ColumnName = pColumnName

            End Sub

        End Class

    End Class

End Namespace
