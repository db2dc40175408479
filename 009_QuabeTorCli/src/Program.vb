' A maintenance command line that turns key=value arguments into a shared dictionary, picks an
' action from the mode parameter, and then reads or rewrites a SQLite repository file, calls the
' management API through ApiConnector, or inspects the local machine. Most read modes build a
' DataTable, from CliHelper or from direct SQL, and hand it to WriteDataTable. That method trims
' the columns, applies a DataView row filter and prints the rows as a padded table, JSON, NDJSON
' or plain text. Modes that delete or compact data first ask for a Y keypress unless silent=true
' is given. Any exception raised by a mode reaches Main, which prints it to stderr and ends the
' process with the exception's HResult. Main must fill Parameters before any other member reads
' it.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Threading
Imports QuabeTor.Api.Client
Imports QuabeTor.Interop
Imports QuabeTor.Server
Imports QuabeTor.Server.Runtime

Module Program

    ''' <summary>
    ''' Holds every command-line argument for the whole run. Keys are lowercased and values keep
    ''' their original case. Main fills it once at startup, and ValidateParameter and ReadParameter
    ''' only read it.
    ''' </summary>
    Private _Parameters As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ReadOnly Property Parameters As Dictionary(Of String, String)
        Get
            Return _Parameters
        End Get
    End Property

    ''' <summary>
    ''' Runs sc.exe sdshow against a fixed service name and returns its trimmed standard output. The
    ''' exit code is never checked, so an sc.exe error message comes back as text just like a real
    ''' descriptor. An exception is also turned into its message, so the environment table always
    ''' gets a string for this column.
    ''' </summary>
    Public Function GetServiceSDDL() As String
        ' The doubled quotes put literal quotation marks around the name, so sc.exe receives it as
        ' one argument even though it contains spaces and an ampersand.
        Dim serviceName As String = """Mail & Deploy"""
        Try
            ' Start a new process to run sc.exe
            Using lProcess As New Process()
                lProcess.StartInfo.FileName = "sc.exe"
                lProcess.StartInfo.Arguments = $"sdshow {serviceName}"
                lProcess.StartInfo.RedirectStandardOutput = True
                ' Redirecting output requires UseShellExecute to be False. Without it,
                ' StandardOutput could not be read below.
                lProcess.StartInfo.UseShellExecute = False
                lProcess.StartInfo.CreateNoWindow = True
                lProcess.Start()
                lProcess.WaitForExit()
                Return lProcess.StandardOutput.ReadToEnd().Trim()
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Has no declared return type, so it returns Object. The result is the account's SID string, a
    ''' "not found" sentence, or an exception message. It never throws, which lets
    ''' GetEnvironmentDataTable put the result straight into a cell.
    ''' </summary>
    Public Function GetSid(pUserName As String)
        Try
            ' A Machine context searches only the local computer's accounts, so a domain-only user
            ' comes back as not found or as an error message.
            Using context As New System.DirectoryServices.AccountManagement.PrincipalContext(System.DirectoryServices.AccountManagement.ContextType.Machine)
                ' Find the user by username
                Using lUserPrincipal = System.DirectoryServices.AccountManagement.UserPrincipal.FindByIdentity(context, pUserName)
                    If lUserPrincipal IsNot Nothing Then
                        Return lUserPrincipal.Sid.ToString()
                    Else
                        Return String.Format("User '{0}' not found.", pUserName)
                    End If
                End Using
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns the user's group names joined with plain commas and no spaces, or the same not-found
    ''' or exception text that GetSid uses. Sorting makes the output stable between runs. For
    ''' example, groups Users and Administrators give "Administrators,Users".
    ''' </summary>
    Public Function GetGroups(pUserName As String)
        Try
            Using context As New System.DirectoryServices.AccountManagement.PrincipalContext(System.DirectoryServices.AccountManagement.ContextType.Machine)
                ' Find the user by username
                Using lUserPrincipal = System.DirectoryServices.AccountManagement.UserPrincipal.FindByIdentity(context, pUserName)
                    If lUserPrincipal IsNot Nothing Then
                        ' Get group memberships for the user
                        Dim groups = lUserPrincipal.GetGroups()
                        ' Convert the list of group names into a comma-separated string
                        Dim groupNames As List(Of String) = groups.Select(Function(g) g.Name).ToList()
                        ' List.Sort uses the default culture-aware string comparer, not ordinal
                        ' order.
                        groupNames.Sort()
                        Return String.Join(",", groupNames)
                    Else
                        Return String.Format("User '{0}' not found.", pUserName)
                    End If
                End Using
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The shared output path for the read modes. Column selection is applied to the table itself
    ''' first, then a DataView applies pFilter as a row-filter expression, and pFormat picks the
    ''' renderer. An empty filter string leaves every row in the view.
    ''' </summary>
    Public Sub WriteDataTable(pDataTable As DataTable, pColumns As String, pExcludeColumns As String, pFilter As String, pFormat As String)
        CliHelper.FilterColumns(pDataTable, pColumns, pExcludeColumns, pFormat)
        Dim lView As New DataView(pDataTable)
        lView.RowFilter = pFilter
        ' The format match is case-sensitive. "table", "json" and "ndjson" have their own
        ' branches, and anything else, including an empty or misspelled format, falls through to
        ' the text layout.
        Select Case pFormat
            Case "table"
                WriteFormattedTable(lView)
            Case "json"
                ' The json and ndjson branches copy the filtered view into a new table with
                ' ToTable, so the converters only see rows that passed the filter.
                ConsoleMessage(CliHelper.ConvertDataTableToJson(lView.ToTable(), False))
            Case "ndjson"
                ConsoleMessage(CliHelper.ConvertDataTableToNdJson(lView.ToTable()))
            Case Else
                WriteAsText(lView)
        End Select
    End Sub

    ''' <summary>
    ''' Prints each row as a numbered block: a dashed separator holding a 1-based counter, then one
    ''' "Column: value" line per column. All lines are joined and written in a single call. An empty
    ''' view prints just an empty line.
    ''' </summary>
    Public Sub WriteAsText(pDataView As DataView)
        Dim lLines As New List(Of String)
        Dim lCounter As Integer = 0
        For Each lRow As DataRowView In pDataView
            lCounter += 1
            lLines.Add(String.Format("------------------ {0} --------------------------", lCounter))
            ' Rows come from the filtered view, but the column list comes from the underlying
            ' table. Every remaining column is printed for each row that passes the filter.
            For Each lColumn As DataColumn In pDataView.Table.Columns
                lLines.Add(String.Format("{0}: {1}", lColumn.ColumnName, lRow(lColumn.ColumnName)))
            Next
        Next
        Console.WriteLine(String.Join(Environment.NewLine, lLines))
    End Sub

    ''' <summary>
    ''' Accepts either a DataTable or a DataView, which is turned into a table first, and throws for
    ''' any other type. A table with no rows also throws, so an empty result in table format ends
    ''' the run through Main's error path instead of printing an empty grid.
    ''' </summary>
    Public Sub WriteFormattedTable(pDataTableOrView As Object)
        Dim lTable As DataTable
        If TypeOf pDataTableOrView Is DataTable Then
            lTable = CType(pDataTableOrView, DataTable)
        ElseIf TypeOf pDataTableOrView Is DataView Then
            lTable = CType(pDataTableOrView, DataView).ToTable()
        Else
            Throw New Exception("Invalid data type. Must be DataTable or DataView.")
        End If

        If lTable Is Nothing OrElse lTable.Rows.Count = 0 Then
            Throw New Exception("No data available.")
        End If

        ' Calculate column widths
        Dim lColumnWidths As New List(Of Integer)
        ' Each column's width is the longest of its header and all its cell texts, plus two
        ' spaces. For example, header "Id" with values "7" and "123" gives a longest length of 3
        ' and a width of 5. No cell is ever wider than its column.
        For Each Column As DataColumn In lTable.Columns
            Dim lMaxLength As Integer = Column.ColumnName.Length
            For Each Row As DataRow In lTable.Rows
                ' A DBNull cell turns into an empty string here, so null values only count as zero
                ' length.
                Dim LValue As String = Row(Column).ToString()
                lMaxLength = Math.Max(lMaxLength, LValue.Length)
            Next
            lColumnWidths.Add(lMaxLength + 2)
        Next

        ' Display header row
        Dim HeaderRow As String = ""
        For i As Integer = 0 To lTable.Columns.Count - 1
            ' Every cell, including the last, is followed by " | ". The three rule lines are sized
            ' from the header string, and data rows have the same total length because they use
            ' the same widths.
            HeaderRow &= lTable.Columns(i).ColumnName.PadRight(lColumnWidths(i)) & " | "
        Next
        Console.WriteLine(New String("-"c, HeaderRow.Length))
        Console.WriteLine(HeaderRow)
        Console.WriteLine(New String("-"c, HeaderRow.Length))

        ' Display data rows
        For Each Row As DataRow In lTable.Rows
            Dim RowValue As String = ""
            For i As Integer = 0 To lTable.Columns.Count - 1
                RowValue &= Row(i).ToString().PadRight(lColumnWidths(i)) & " | "
            Next
            Console.WriteLine(RowValue)
        Next

        Console.WriteLine(New String("-"c, HeaderRow.Length))
    End Sub

    ''' <summary>
    ''' Runs a query against the repository file and prints the result as a padded table. It
    ''' inherits WriteFormattedTable's exception when the query returns no rows.
    ''' </summary>
    Public Sub WriteTableFromSql(pPath As String, pSql As String)
        Using lTable As DataTable = GetDataTable(pPath, pSql)
            WriteFormattedTable(lTable)
        End Using
    End Sub

    ''' <summary>
    ''' Opens a fresh connection per call and runs pSql exactly as given, without parameters.
    ''' DataTable.Load copies all rows into memory before the connection closes, so the returned
    ''' table stays usable after the Using block ends.
    ''' </summary>
    Public Function GetDataTable(pPath As String, pSql As String) As DataTable
        Dim lResult As New DataTable
        Using lConnection As New SQLiteConnection($"Data Source={pPath};Version=3")
            lConnection.Open()
            Dim lCommand As SQLiteCommand
            lCommand = lConnection.CreateCommand()
            lCommand.CommandText = pSql
            Using lReader = lCommand.ExecuteReader()
                lResult.Load(lReader)
            End Using
        End Using
        Return lResult
    End Function

    Public Function CleanVersion(pVersion As Version) As Version
        If pVersion.Revision = 100 Then
            Return New Version(pVersion.Major, pVersion.Minor, pVersion.Build)
        Else
            Return pVersion
        End If
    End Function

    Public Function GetCliVersion() As String
        ' This is the version of the running CLI assembly itself, not of the server library that
        ' GetMadBuildInfoDataTable inspects.
        Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
    End Function

    Public Function GetCliInformationalVersion() As String
        Return System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttribute(Of System.Reflection.AssemblyInformationalVersionAttribute)().InformationalVersion
    End Function

    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row, or Nothing when the query returns
    ''' no rows. Returning inside the Using block still disposes the connection.
    ''' </summary>
    Function GetValue(pPath As String, pSql As String) As Object
        Using lConnection As New SQLiteConnection($"Data Source={pPath};Version=3")
            lConnection.Open()
            Dim lCommand As SQLiteCommand
            lCommand = lConnection.CreateCommand()
            lCommand.CommandText = pSql
            Return lCommand.ExecuteScalar()
        End Using
    End Function

    Public Sub Main(pArgs() As String)

        Try
            For Each lArg In pArgs
                ' Splits each argument at its first "=". The text before it becomes the lowercased
                ' key, and everything after it is the value. For example, "Path=C:\a=b" stores key
                ' "path" with value "C:\a=b". An argument without "=" gets a value equal to the
                ' whole argument, because IndexOf returns -1 and Substring(0) keeps everything. A
                ' repeated key keeps only its last value.
                Parameters((lArg.Split("="c))(0).ToLower) = lArg.Substring(lArg.IndexOf("=") + 1)
            Next
            ValidateParameter("mode")
            ' The mode value is lowercased here, so "mode=GetLogs" and "mode=getlogs" pick the
            ' same branch. Several modes also accept short aliases.
            Select Case Parameters("mode").ToLower
                Case "cleanrepository"
                    ' Only the exact lowercase text "true" skips the prompt. "silent=True" still
                    ' asks. The warning goes to stderr so that stdout holds only command output.
                    If ReadParameter("silent", "false") <> "true" Then
                        Console.Error.WriteLine("Warning - this command will remove some data from your repository. We strongly recommend stopping the Mail & Deploy Windows service and taking a backup before running this. Press Y if you wish to continue.")
                        ' ReadKey(True) reads one key without echoing it. Any key other than y or
                        ' Y returns from Main with nothing changed and a normal exit code.
                        ' Console.ReadKey fails when input is redirected, so unattended runs need
                        ' silent=true.
                        Dim lKey As String = Console.ReadKey(True).KeyChar.ToString.ToLower
                        If lKey <> "y" Then
                            Exit Sub
                        End If
                    End If
                    CleanRepository()
                Case "syncauthorizations"
                    SyncAuthorizations()
                Case "deploycontent"
                    DeployContent()
                ' These two modes are still listed but end with the same "not supported" error as
                ' an unknown mode.
                Case "makeonprem"
                    Throw New Exception($"Mode '{Parameters("mode")}' is not supported.")
                Case "makesaas"
                    Throw New Exception($"Mode '{Parameters("mode")}' is not supported.")
                Case "getlogs", "gl"
                    WriteLogs()
                Case "getexecutionlogs", "gel"
                    WriteExecutionLogs()
                Case "getemailservers", "ges"
                    WriteEmailServers()
                Case "getreports"
                    WriteReports()
                Case "getlibraryreportdocuments"
                    WriteLibraryReportDocuments()
                Case "updatelibraryreportdocumentsexpiration"
                    UpdatedLibraryReportDocumentsExpiration()
                Case "getendpoints"
                    WriteEndpoints()
                Case "getidentityproviders"
                    WriteIdentityProviders()
                Case "getdatasources"
                    WriteDatasources()
                Case "summariseentities", "summarizeentities", "se"
                    WriteEntities()
                Case "summariserepository", "summarizerepository", "sr"
                    WriteRepositorySummary()
                Case "getmadbuildinfo"
                    WriteMadBuildInfo()
                Case "getwindowseventlogs"
                    WriteWindowsEventLogs()
                Case "getenvironment"
                    WriteEnvironment()
                Case "collectlogs"
                    CollectLogs()
                Case "cleanhistory"
                    If ReadParameter("silent", "false") <> "true" Then
                        Console.Error.WriteLine("Warning - this command will remove some data from your repository. We strongly recommend stopping the Mail & Deploy Windows service and taking a backup before running this. Press Y if you wish to continue.")
                        Dim lKey As String = Console.ReadKey(True).KeyChar.ToString.ToLower
                        If lKey <> "y" Then
                            Exit Sub
                        End If
                    End If
                    CleanHistory()
                Case "removeexpiredcontent"
                    If ReadParameter("silent", "false") <> "true" Then
                        Console.Error.WriteLine("Warning - this command will remove some data from your repository. We strongly recommend stopping the Mail & Deploy Windows service and taking a backup before running this. You can also run it first with dryRun=true to preview what changes it will make. Press Y if you wish to continue.")
                        Dim lKey As String = Console.ReadKey(True).KeyChar.ToString.ToLower
                        If lKey <> "y" Then
                            Exit Sub
                        End If
                    End If
                    RemoveExpiredContent()
                Case "optimise", "optimize"
                    If ReadParameter("silent", "false") <> "true" Then
                        Console.Error.WriteLine($"Warning - this command will compact your repository. We recommend stopping the Mail & Deploy Windows service and taking a backup before running this. Press Y if you wish to continue.")
                        Dim lKey As String = Console.ReadKey(True).KeyChar.ToString.ToLower
                        If lKey <> "y" Then
                            Exit Sub
                        End If
                    End If
                    Optimise()
                Case "create_user"
                    If ReadParameter("silent", "false") <> "true" Then
                        Console.Error.WriteLine("Warning - this command will create a new user in your system. Press Y if you wish to continue.")
                        Dim lKey As String = Console.ReadKey(True).KeyChar.ToString.ToLower
                        If lKey <> "y" Then
                            Exit Sub
                        End If
                    End If
                    CreateUser()
                Case "update_365_server"
                    UpdateMicrosoft365OutlookEMailServer()
                Case "getusers"
                    GetUsers()
                Case "gettasks"
                    GetTasks()
                Case "getexecutionplans"
                    GetExecutionPlans()
                Case "updatecallbackurl"
                    UpdateCallbackUrl()
                Case "renameidentityprovider"
                    RenameIdentityProvider()
                Case "getuserdirectories"
                    WriteUserDirectories()
                Case "getfeatureflags"
                    WriteFeatureFlags()
                Case Else
                    Throw New Exception($"Mode '{Parameters("mode")}' is not supported.")
            End Select
        Catch ex As Exception
            If TypeOf ex Is ApiException Then
                Dim lApiException As ApiException = CType(ex, ApiException)
                ConsoleError($"{lApiException.Message}{Environment.NewLine}{lApiException.Response.RawData}")
                lApiException = Nothing
            Else
                ConsoleError(ex.Message)
            End If
            ' Exit codes come from the exception's HResult. A plain Exception, used by most checks
            ' in this module, gives -2146233088, so scripts can detect failure by any nonzero
            ' code. Declining a confirmation prompt exits with 0 instead.
            Environment.Exit(ex.HResult)
        End Try
    End Sub

    Sub ConsoleError(pMessage As String)
        ' The color is reset right after the write, so later output does not stay red.
        Console.ForegroundColor = ConsoleColor.Red
        Console.Error.WriteLine(pMessage)
        Console.ResetColor()
    End Sub

    Sub ConsoleMessage(pMessage As String)
        Console.WriteLine(pMessage)
    End Sub

    Public Sub ValidateParameter(pName As String)
        ' Only checks that the key exists. An argument like "path=" with an empty value passes,
        ' and the empty path then fails further in.
        If Not Parameters.ContainsKey(pName.ToLower) Then
            Throw New Exception($"The parameter '{pName.ToLower}' is missing.")
        End If
    End Sub

    Public Function ReadParameter(pName As String, Optional pDefaultValue As String = "") As String
        ' The name is lowercased to match how Main stored the keys. That lets callers use readable
        ' names such as "maxAgeInDays" while users can type them in any case.
        If Not Parameters.ContainsKey(pName.ToLower) Then
            Return pDefaultValue
        Else
            Return Parameters(pName.ToLower)
        End If
    End Function
    'path	The service installation directory
    'maxAgeInDays	[optional, default=30] The number of days to look back for logs
    'outputFile	[optional] The output file path to compress to. If not that logs are compressed and placed in the application directory.
    Sub CollectLogs()
        ' Both the staging folder and the final ZIP are placed under the executable's base
        ' directory, not the current working directory.
        Dim lCurrentPath As String = AppDomain.CurrentDomain.BaseDirectory
        Dim lRepositoryPath As String = String.Empty
        Dim lExecutionLogs As DataTable = Nothing
        Dim lRepositorySummaryTable As DataTable = Nothing
        Dim lEndpointsTable As DataTable = Nothing
        Dim lUserDirectoriesTable As DataTable = Nothing
        Dim lEntitySummaryTable As DataTable = Nothing
        Dim lMadBuildInfoTable As DataTable = Nothing
        Dim lLogsTable As DataTable = Nothing
        Dim lEnvironmentTable As DataTable = Nothing
        Dim lWindowsEventLogsTable As DataTable = Nothing
        Dim lConsoleOutput As List(Of String) = New List(Of String)
        ' Every progress message goes to the console with a time-only stamp and into
        ' lConsoleOutput with a full date-and-time stamp. That list becomes log.txt, so messages
        ' logged after log.txt is written, such as the ZIP steps, appear only on the console.
        Dim lWriteConsole As Action(Of String) = Sub(msg As String)
                                                     Console.WriteLine($"{DateTime.Now.ToString("HH:mm:ss")}: {msg}")
                                                     lConsoleOutput.Add($"{DateTime.Now.ToString("dd/MM/yy HH:mm:ss")}: {msg}")
                                                 End Sub

        Dim lOutputFolderName As String = ReadParameter("outputfile", "")
        If String.IsNullOrEmpty(lOutputFolderName) Then
            ' The default name is "collectlogs-" followed by day, month, two-digit year, hour,
            ' minute and second. Each run therefore gets its own folder and ZIP unless outputFile
            ' is given.
            lOutputFolderName = $"collectlogs-{DateTime.Now.ToString("dd-MM-yy-HH-mm-ss")}"
        End If
        ' Path.Combine returns the second argument unchanged when it is rooted, so an absolute
        ' outputFile replaces the base directory completely.
        Dim lOutputFolderPath As String = Path.Combine(lCurrentPath, lOutputFolderName)

        ValidateParameter("path")
        Dim lInstallationPath As String = ReadParameter("path", "")

        ' Integer.Parse throws on non-numeric text, so a bad maxAgeInDays stops the run before
        ' anything is collected.
        Dim lMaxAgeInDays As Integer = Integer.Parse(ReadParameter("maxAgeInDays", "30"))
        lWriteConsole($"path={lInstallationPath}")
        lWriteConsole($"maxAgeInDays={lMaxAgeInDays}")

        ' The path may be the repository .db file itself or the installation directory that holds
        ' Data\Repository.db. The extension check is case-sensitive: "REPOSITORY.DB" is treated as
        ' a directory, gets "\Data\Repository.db" appended, and fails the existence check.
        If File.Exists(lInstallationPath) AndAlso New FileInfo(lInstallationPath).Extension = ".db" Then
            lRepositoryPath = lInstallationPath
        Else
            lRepositoryPath = Path.Combine(lInstallationPath, "Data", "Repository.db")
            If Not File.Exists(lRepositoryPath) Then
                Throw New Exception($"Could not find '{lRepositoryPath}")
            End If
        End If

        lWriteConsole($"Repository Path={lRepositoryPath}")

        ' One CliHelper on the repository file serves the summary, execution-log, endpoint and
        ' user-directory queries below.
        Dim lCliHelper As New CliHelper(lRepositoryPath)

        lWriteConsole("Extracting repository summary")
        lRepositorySummaryTable = lCliHelper.GetRepositorySummary()
        lWriteConsole("Extracting entity summary")
        lEntitySummaryTable = GetEntitiesDataTable(lRepositoryPath)
        lWriteConsole("Extracting execution logs")
        ' Execution logs are capped at 500 lines here, while the getexecutionlogs mode defaults to
        ' -1. The "json" format is passed through to the helper.
        lExecutionLogs = lCliHelper.GetExecutionLogEntries(lMaxAgeInDays, 500, "json")
        lWriteConsole("Extracting end points")
        lEndpointsTable = lCliHelper.GetEndpoints()
        lUserDirectoriesTable = lCliHelper.GetUserDirectories()

        ' When path points at a .db file, this DLL path and the Logs path below are built from a
        ' file name, so they never exist and both sections are skipped with a message.
        Dim lMadDll As String = Path.Combine(lInstallationPath, "Library", "QuabeTor.Server.dll")
        If File.Exists(lMadDll) Then
            lMadBuildInfoTable = GetMadBuildInfoDataTable(lMadDll)
        Else
            lWriteConsole($"Skipping build info, cannot locate DLL from path {lInstallationPath}")
        End If

        Dim lLogsPath = Path.Combine(lInstallationPath, "Logs")
        If Directory.Exists(lLogsPath) Then
            lLogsTable = CliHelper.GetLogEntries(lMaxAgeInDays, Path.Combine(lInstallationPath, "Logs"), True)
        Else
            lWriteConsole($"Skipping logs, cannot locate Logs folder from path {lInstallationPath}")
        End If

        lWriteConsole("Extracting Windows environment")
        ' The username argument is optional. When it is given, the environment row also gets that
        ' account's SID and group list.
        lEnvironmentTable = GetEnvironmentDataTable(ReadParameter("username", ""))
        lWriteConsole("Extracting Windows event logs")
        lWindowsEventLogsTable = CliHelper.GetWindowsEventLogs(lMaxAgeInDays)

        ' If the folder already exists, files with the same names inside it are overwritten by
        ' WriteAllText.
        If Not Directory.Exists(lOutputFolderPath) Then
            lWriteConsole($"Creating directory '{lOutputFolderPath}'")
            Directory.CreateDirectory(lOutputFolderPath)
        End If

        ' Each collected table is written to its own JSON file, named after the CLI mode that
        ' produces the same data. A table left as Nothing, because its source was skipped,
        ' produces no file.
        If Not lEnvironmentTable Is Nothing Then
            lWriteConsole($"Writing getenvironment.json")
            ' This uses the same converter as the json output format, with its second argument set
            ' to True instead of the False that WriteDataTable passes.
            Dim lEnvironmentJson As String = CliHelper.ConvertDataTableToJson(lEnvironmentTable, True)
            File.WriteAllText(Path.Combine(lOutputFolderPath, "getenvironment.json"), lEnvironmentJson)
        End If

        If Not lMadBuildInfoTable Is Nothing Then
            lWriteConsole($"Writing getmadbuildinfo.json")
            Dim lMadBuildInfoJson As String = CliHelper.ConvertDataTableToJson(lMadBuildInfoTable, True)
            File.WriteAllText(Path.Combine(lOutputFolderPath, "getmadbuildinfo.json"), lMadBuildInfoJson)
        End If

        If Not lLogsTable Is Nothing Then
            lWriteConsole($"Writing getlogs.json")
            Dim lLogsJson As String = CliHelper.ConvertDataTableToJson(lLogsTable, True)
            File.WriteAllText(Path.Combine(lOutputFolderPath, "getlogs.json"), lLogsJson)
        End If

        If Not lExecutionLogs Is Nothing Then
            lWriteConsole($"Writing getexecutionlogs.json")
            Dim lExecutionLogsJson As String = CliHelper.ConvertDataTableToJson(lExecutionLogs, True)
            File.WriteAllText(Path.Combine(lOutputFolderPath, "getexecutionlogs.json"), lExecutionLogsJson)
        End If

        If Not lWindowsEventLogsTable Is Nothing Then
            lWriteConsole($"Writing getwindowseventlogs.json")
            Dim lWindowsEventLogsJson As String = CliHelper.ConvertDataTableToJson(lWindowsEventLogsTable, True)
            File.WriteAllText(Path.Combine(lOutputFolderPath, "getwindowseventlogs.json"), lWindowsEventLogsJson)
        End If

        If Not lEndpointsTable Is Nothing Then
            lWriteConsole($"Writing getendpoints.json")
            Dim lEndpointsJson As String = CliHelper.ConvertDataTableToJson(lEndpointsTable, True)
            File.WriteAllText(Path.Combine(lOutputFolderPath, "getendpoints.json"), lEndpointsJson)
        End If

        If Not lUserDirectoriesTable Is Nothing Then
            lWriteConsole($"Writing getuserdirectories.json")
            Dim lUserDirectoriesJson As String = CliHelper.ConvertDataTableToJson(lUserDirectoriesTable, True)
            File.WriteAllText(Path.Combine(lOutputFolderPath, "getuserdirectories.json"), lUserDirectoriesJson)
        End If

        If Not lRepositorySummaryTable Is Nothing Then
            lWriteConsole($"Writing summariserepository.json")
            Dim lRepositorySummaryJson As String = CliHelper.ConvertDataTableToJson(lRepositorySummaryTable, True)
            File.WriteAllText(Path.Combine(lOutputFolderPath, "summariserepository.json"), lRepositorySummaryJson)
        End If

        If Not lEntitySummaryTable Is Nothing Then
            lWriteConsole($"Writing getentities.json")
            Dim lEntitiesJson As String = CliHelper.ConvertDataTableToJson(lEntitySummaryTable, True)
            File.WriteAllText(Path.Combine(lOutputFolderPath, "getentities.json"), lEntitiesJson)
        End If

        lWriteConsole($"Writing log output to log.txt")
        File.WriteAllLines(Path.Combine(lOutputFolderPath, "log.txt"), lConsoleOutput)

        Dim lOutputCompressedFileName As String = $"{lOutputFolderName}.zip"
        Dim lOutputCompressedPath As String = Path.Combine(lCurrentPath, lOutputCompressedFileName)

        ' ZipFile.CreateFromDirectory throws when the destination already exists, so an older ZIP
        ' with the same name is deleted first.
        If File.Exists(lOutputCompressedPath) Then
            lWriteConsole($"Deleting existing ZIP file '{lOutputCompressedPath}'")
            File.Delete(lOutputCompressedPath)
        End If

        ' Create the ZIP file
        lWriteConsole($"Creating ZIP file '{lOutputCompressedPath}' from '{lOutputFolderPath}'")
        ZipFile.CreateFromDirectory(lOutputFolderPath, lOutputCompressedPath)

        lWriteConsole($"Deleting log file directory '{lOutputFolderPath}")
        ' Removing the staging folder recursively leaves the ZIP as the only output of the run.
        Directory.Delete(lOutputFolderPath, True)
    End Sub

    ''' <summary>
    ''' Always returns a table with exactly one row holding Version and VersionCaption. A missing
    ''' file or a load failure is written into the cells as text instead of being thrown, so
    ''' CollectLogs and WriteMadBuildInfo always get something to print.
    ''' </summary>
    Public Function GetMadBuildInfoDataTable(pPath As String) As DataTable
        Dim lAssemblyPath As String = String.Empty
        Dim lResult As New DataTable
        Dim lVersion As String = String.Empty
        Dim lVersionCaption As String = String.Empty
        lResult.Columns.Add("Version", GetType(String))
        lResult.Columns.Add("VersionCaption", GetType(String))
        ' pPath may be an installation directory, in which case the DLL is looked up under its
        ' Library folder, or the DLL path itself.
        If System.IO.Directory.Exists(pPath) Then
            lAssemblyPath = System.IO.Path.Combine(pPath, "Library", "QuabeTor.Server.dll")
        Else
            lAssemblyPath = pPath
        End If
        If Not System.IO.File.Exists(lAssemblyPath) Then
            lResult.Rows.Add($"Cannot find file '{lAssemblyPath}'", $"Cannot find file '{lAssemblyPath}'")
        Else
            Try
                ' Assembly.LoadFile loads the DLL into this process to read its metadata. Any
                ' failure becomes the cell text instead of being thrown.
                lVersion = CleanVersion([Assembly].LoadFile(lAssemblyPath).GetName().Version).ToString
            Catch ex As Exception
                lVersion = ex.Message
            End Try

            Try
                ' If the DLL has no informational-version attribute, the caption is the literal
                ' text "Empty" instead of a blank cell.
                Dim lAttribute = [Assembly].LoadFile(lAssemblyPath).GetCustomAttribute(Of AssemblyInformationalVersionAttribute)()
                If lAttribute Is Nothing Then
                    lVersionCaption = "Empty"
                Else
                    lVersionCaption = lAttribute.InformationalVersion
                End If
            Catch ex As Exception
                lVersionCaption = ex.Message
            End Try

            lResult.Rows.Add(lVersion, lVersionCaption)
        End If

        Return lResult
    End Function

    Public Sub WriteMadBuildInfo()
        Dim lFormat As String = String.Empty
        Dim lResult As New DataTable

        Dim lAssemblyPath As String = String.Empty

        ' path may be an installation directory or a direct DLL path; GetMadBuildInfoDataTable
        ' handles both.
        ValidateParameter("path")
        lResult = GetMadBuildInfoDataTable(ReadParameter("path", ""))

        lFormat = ReadParameter("format", "")
        WriteDataTable(lResult, "", "", "", lFormat)

    End Sub

    ''' <summary>
    ''' Builds a one-row snapshot of the local machine: clock and time zone, OS and runtime
    ''' versions, CPU count, CLI versions, memory, drive C space and the service security
    ''' descriptor. When pUser is given, two more columns hold that account's SID and groups.
    ''' </summary>
    Public Function GetEnvironmentDataTable(Optional pUser As String = "") As DataTable
        Dim lSid As String = String.Empty

        Dim lTable As New DataTable()
        lTable.Columns.Add("Timestamp", GetType(DateTime))
        lTable.Columns.Add("TimestampUnix", GetType(Long))
        lTable.Columns.Add("TimeZoneDisplayName", GetType(String))
        lTable.Columns.Add("TimeZoneBaseUtcOffset", GetType(String))
        lTable.Columns.Add("TimeZoneCurrentUtcOffset", GetType(String))
        lTable.Columns.Add("TimeZoneSupportsDaylightSavingTime", GetType(String))
        lTable.Columns.Add("WindowsVersion", GetType(String))
        lTable.Columns.Add("DotNetVersion", GetType(String))
        lTable.Columns.Add("ProcessorCount", GetType(Integer))
        lTable.Columns.Add("CliVersion", GetType(String))
        lTable.Columns.Add("CliInformationalVersion", GetType(String))
        lTable.Columns.Add("TotalPhysicalMemoryGB", GetType(Long))
        lTable.Columns.Add("AvailablePhysicalMemoryGB", GetType(Long))
        lTable.Columns.Add("AvailableFreeSpaceOnCDrive", GetType(Long))
        lTable.Columns.Add("TotalFreeSpaceOnCDrive", GetType(Long))
        lTable.Columns.Add("TotalSizeOnCDrive", GetType(Long))
        lTable.Columns.Add("ServiceSDDL", GetType(String))

        ' Drive C is fixed in code. The three disk columns are raw byte counts, while the two
        ' memory columns are in whole gigabytes.
        Dim driveC As New DriveInfo("C")

        ' TimestampUnix is built from a DateTimeOffset carrying the local offset, so it is the
        ' true UTC instant of lSpecificTime. The current UTC offset column is taken for the same
        ' moment.
        Dim lSpecificTime As DateTime = DateTime.Now
        Dim lTimeZone As TimeZoneInfo = TimeZoneInfo.Local

        ' Create an instance of ComputerInfo
        Dim lComputerInfo As New Microsoft.VisualBasic.Devices.ComputerInfo()
        ' Rows.Add fills values by position, so the order of values must match the order of
        ' Columns.Add calls. The two user columns are added last, which is why GetSid and
        ' GetGroups come last in the first call.
        If pUser <> "" Then
            lTable.Columns.Add("ServiceUserSid", GetType(String))
            lTable.Columns.Add("ServiceUserGroups", GetType(String))
            ' Add information to the table
            lTable.Rows.Add(lSpecificTime, New DateTimeOffset(lSpecificTime).ToUnixTimeSeconds(), lTimeZone.DisplayName, lTimeZone.BaseUtcOffset.ToString, lTimeZone.GetUtcOffset(lSpecificTime), lTimeZone.SupportsDaylightSavingTime, Environment.OSVersion, Environment.Version, Environment.ProcessorCount, GetCliVersion, GetCliInformationalVersion, lComputerInfo.TotalPhysicalMemory / 1024 / 1024 / 1024, lComputerInfo.AvailablePhysicalMemory / 1024 / 1024 / 1024, driveC.AvailableFreeSpace, driveC.TotalFreeSpace, driveC.TotalSize, GetServiceSDDL(), GetSid(pUser), GetGroups(pUser))
        Else
            ' Add information to the table
            lTable.Rows.Add(lSpecificTime, New DateTimeOffset(lSpecificTime).ToUnixTimeSeconds(), lTimeZone.DisplayName, lTimeZone.BaseUtcOffset.ToString, lTimeZone.GetUtcOffset(lSpecificTime), lTimeZone.SupportsDaylightSavingTime, Environment.OSVersion, Environment.Version, Environment.ProcessorCount, GetCliVersion, GetCliInformationalVersion, lComputerInfo.TotalPhysicalMemory / 1024 / 1024 / 1024, lComputerInfo.AvailablePhysicalMemory / 1024 / 1024 / 1024, driveC.AvailableFreeSpace, driveC.TotalFreeSpace, driveC.TotalSize, GetServiceSDDL())
        End If
        Return lTable
    End Function

    ''' <summary>
    ''' The username argument is optional; without it, the table has no SID or group columns.
    ''' </summary>
    Public Sub WriteEnvironment()
        Dim lFormat As String = String.Empty
        Dim lSid As String = String.Empty

        lFormat = ReadParameter("format", "")
        WriteDataTable(GetEnvironmentDataTable(ReadParameter("username", "")), "", "", "", lFormat)
    End Sub

    ''' <summary>
    ''' Here path must be the installation directory, and log files are read from its Logs
    ''' subfolder. This differs from getexecutionlogs, where path is the repository file.
    ''' </summary>
    Public Sub WriteLogs()
        Dim lPath As String = String.Empty
        Dim lFilter As String = String.Empty
        Dim lColumns As String = String.Empty
        Dim lExcludeColumns As String = String.Empty
        Dim lFormat As String = String.Empty
        Dim lIncludeDebugLogs As Boolean = False
        ValidateParameter("path")
        lPath = ReadParameter("path", "")
        lFilter = ReadParameter("filter", "")
        lColumns = ReadParameter("columns", "")
        lExcludeColumns = ReadParameter("excludeColumns", "")
        lFormat = ReadParameter("format", "")
        Dim lMaxAgeInDays As Integer = Integer.Parse(ReadParameter("maxAgeInDays", "30"))
        ' This flag is compared case-insensitively, unlike silent and dryRun elsewhere in this
        ' module.
        lIncludeDebugLogs = (ReadParameter("includeDebugLogs", "false").ToLower = "true")
        ' Only the installation directory is checked. A missing Logs folder inside it is left for
        ' CliHelper.GetLogEntries to handle.
        If Not Directory.Exists(lPath) Then
            Throw New Exception($"'{lPath}' is not a valid directory. This should be the QuabeTor installation directory.")
        End If
        Dim lLogsFolder As String = Path.Combine(lPath, "Logs")
        WriteDataTable(CliHelper.GetLogEntries(lMaxAgeInDays, lLogsFolder, lIncludeDebugLogs), lColumns, lExcludeColumns, lFilter, lFormat)
    End Sub

    ''' <summary>
    ''' Reads the parameter installationDirectory instead of path. Each line of feature-flags.config
    ''' becomes one row in a single RawLine column, so the raw text is printed with no parsing.
    ''' </summary>
    Public Sub WriteFeatureFlags()
        Dim lPath As String = String.Empty
        Dim lFormat As String = String.Empty
        ValidateParameter("installationDirectory")
        lPath = ReadParameter("installationDirectory", "")
        lFormat = ReadParameter("format", "")

        If Not Directory.Exists(lPath) Then
            Throw New Exception($"'{lPath}' is not a valid directory. This should be the QuabeTor installation directory.")
        End If

        Dim lEntries As New DataTable
        lEntries.Columns.Add("RawLine")

        Dim lFeatureFlagsConfigPath As String = Path.Combine(lPath, "feature-flags.config")

        ' A missing config file gives an empty table. With format=table that ends in
        ' WriteFormattedTable's "No data available." error, while the other formats print an empty
        ' result.
        If File.Exists(lFeatureFlagsConfigPath) Then
            For Each lLine As String In File.ReadAllLines(lFeatureFlagsConfigPath)
                lEntries.Rows.Add(lLine)
            Next
        End If

        WriteDataTable(lEntries, String.Empty, String.Empty, String.Empty, lFormat)

    End Sub

    Public Sub WriteExecutionLogs()
        Dim lPath As String = String.Empty
        Dim lFilter As String = String.Empty
        Dim lColumns As String = String.Empty
        Dim lExcludeColumns As String = String.Empty
        Dim lFormat As String = String.Empty
        Dim lMaxAgeInDays As Integer = -1
        Dim lReportDocumentId As String = String.Empty
        Dim lMaxLogLines As Integer = 0

        ValidateParameter("path")
        lPath = ReadParameter("path", "")
        lFilter = ReadParameter("filter", "")
        lColumns = ReadParameter("columns", "")
        lExcludeColumns = ReadParameter("excludeColumns", "")
        lFormat = ReadParameter("format", "")
        lMaxAgeInDays = Integer.Parse(ReadParameter("maxAgeInDays", "30"))
        ' The -1 default is passed straight through. CollectLogs passes 500 for the same argument.
        lMaxLogLines = Integer.Parse(ReadParameter("maxLogLines", "-1"))
        ' path is the repository file here. The format value is passed both to the helper and to
        ' the renderer.
        WriteDataTable(New CliHelper(lPath).GetExecutionLogEntries(lMaxAgeInDays, lMaxLogLines, lFormat), lColumns, lExcludeColumns, lFilter, lFormat)
    End Sub

    ''' <summary>
    ''' Needs no path because it reads the machine's Windows event logs directly. Only the age,
    ''' filter, column and format options apply.
    ''' </summary>
    Sub WriteWindowsEventLogs()

        Dim lPath As String = String.Empty
        Dim lFilter As String = String.Empty
        Dim lColumns As String = String.Empty
        Dim lExcludeColumns As String = String.Empty
        Dim lFormat As String = String.Empty

        Dim lMaxAgeInDays As Integer = Integer.Parse(ReadParameter("maxAgeInDays", "30"))
        lFilter = ReadParameter("filter", "")
        lColumns = ReadParameter("columns", "")
        lExcludeColumns = ReadParameter("excludeColumns", "")
        lFormat = ReadParameter("format", "")
        WriteDataTable(CliHelper.GetWindowsEventLogs(lMaxAgeInDays), lColumns, lExcludeColumns, lFilter, lFormat)
    End Sub

    ''' <summary>
    ''' Reached through mode=create_user only after the confirmation prompt, and then always fails.
    ''' Main turns that into a nonzero exit code.
    ''' </summary>
    Sub CreateUser()
        Throw New Exception("Not supported in this build.")
    End Sub

    Sub UpdateMicrosoft365OutlookEMailServer()
        Throw New Exception("Not supported in this build.")
    End Sub

    ''' <summary>
    ''' Like the other read modes below, this treats path as the repository file handed to
    ''' CliHelper. It reads columns, excludeColumns, filter and format with the same meanings as in
    ''' WriteDataTable.
    ''' </summary>
    Sub GetTasks()
        Dim lPath As String = String.Empty
        Dim lFormat As String = String.Empty
        Dim lColumns As String = String.Empty
        Dim lExcludeColumns As String = String.Empty
        Dim lFilter As String = String.Empty
        ValidateParameter("path")
        lPath = ReadParameter("path", "")

        lFormat = ReadParameter("format", "")
        lColumns = ReadParameter("columns", "")
        lExcludeColumns = ReadParameter("excludeColumns", "")
        lFilter = ReadParameter("filter", "")
        WriteDataTable(New CliHelper(lPath).GetTasks(), lColumns, lExcludeColumns, lFilter, lFormat)
    End Sub

    Sub GetExecutionPlans()
        Dim lPath As String = String.Empty
        Dim lFormat As String = String.Empty
        Dim lColumns As String = String.Empty
        Dim lExcludeColumns As String = String.Empty
        Dim lFilter As String = String.Empty
        ValidateParameter("path")
        lPath = ReadParameter("path", "")

        lFormat = ReadParameter("format", "")
        lColumns = ReadParameter("columns", "")
        lExcludeColumns = ReadParameter("excludeColumns", "")
        lFilter = ReadParameter("filter", "")
        WriteDataTable(New CliHelper(lPath).GetExecutionPlans(), lColumns, lExcludeColumns, lFilter, lFormat)
    End Sub

    Sub GetUsers()
        Dim lPath As String = String.Empty
        Dim lFormat As String = String.Empty
        Dim lColumns As String = String.Empty
        Dim lExcludeColumns As String = String.Empty
        Dim lFilter As String = String.Empty
        ValidateParameter("path")
        lPath = ReadParameter("path", "")

        lFormat = ReadParameter("format", "")
        lColumns = ReadParameter("columns", "")
        lExcludeColumns = ReadParameter("excludeColumns", "")
        lFilter = ReadParameter("filter", "")
        WriteDataTable(New CliHelper(lPath).GetUsers(), lColumns, lExcludeColumns, lFilter, lFormat)
    End Sub

    ''' <summary>
    ''' Uses the same option set as GetTasks; only the CliHelper query differs.
    ''' </summary>
    Sub WriteEndpoints()
        Dim lPath As String = String.Empty
        Dim lFormat As String = String.Empty
        Dim lColumns As String = String.Empty
        Dim lExcludeColumns As String = String.Empty
        Dim lFilter As String = String.Empty
        ValidateParameter("path")
        lPath = ReadParameter("path", "")

        lFilter = ReadParameter("filter", "")
        lColumns = ReadParameter("columns", "")
        lExcludeColumns = ReadParameter("excludeColumns", "")
        lFormat = ReadParameter("format", "")


        WriteDataTable(New CliHelper(lPath).GetEndpoints(), lColumns, lExcludeColumns, lFilter, lFormat)
    End Sub

    Sub WriteIdentityProviders()
        Dim lPath As String = String.Empty
        Dim lFormat As String = String.Empty
        Dim lColumns As String = String.Empty
        Dim lExcludeColumns As String = String.Empty
        Dim lFilter As String = String.Empty
        ValidateParameter("path")
        lPath = ReadParameter("path", "")

        lFilter = ReadParameter("filter", "")
        lColumns = ReadParameter("columns", "")
        lExcludeColumns = ReadParameter("excludeColumns", "")
        lFormat = ReadParameter("format", "")

        WriteDataTable(New CliHelper(lPath).GetIdentityProviders(), lColumns, lExcludeColumns, lFilter, lFormat)
    End Sub

    Sub UpdateCallbackUrl()
        Throw New Exception("Not supported in this build.")
    End Sub

    Sub RenameIdentityProvider()
        Throw New Exception("Not supported in this build.")
    End Sub

    Sub WriteUserDirectories()
        Dim lPath As String = String.Empty
        Dim lFormat As String = String.Empty
        Dim lColumns As String = String.Empty
        Dim lExcludeColumns As String = String.Empty
        Dim lFilter As String = String.Empty
        ValidateParameter("path")
        lPath = ReadParameter("path", "")

        lFilter = ReadParameter("filter", "")
        lColumns = ReadParameter("columns", "")
        lExcludeColumns = ReadParameter("excludeColumns", "")
        lFormat = ReadParameter("format", "")

        WriteDataTable(New CliHelper(lPath).GetUserDirectories(), lColumns, lExcludeColumns, lFilter, lFormat)
    End Sub

    Sub WriteDatasources()
        Dim lPath As String = String.Empty
        Dim lFormat As String = String.Empty
        Dim lColumns As String = String.Empty
        Dim lExcludeColumns As String = String.Empty
        Dim lFilter As String = String.Empty
        ValidateParameter("path")
        lPath = ReadParameter("path", "")

        lFilter = ReadParameter("filter", "")
        lColumns = ReadParameter("columns", "")
        lExcludeColumns = ReadParameter("excludeColumns", "")
        lFormat = ReadParameter("format", "")

        WriteDataTable(New CliHelper(lPath).GetDatasources(), lColumns, lExcludeColumns, lFilter, lFormat)
    End Sub

    Sub WriteEmailServers()
        Dim lPath As String = String.Empty
        Dim lFormat As String = String.Empty
        Dim lColumns As String = String.Empty
        Dim lExcludeColumns As String = String.Empty
        Dim lFilter As String = String.Empty
        ValidateParameter("path")
        lPath = ReadParameter("path", "")

        lFilter = ReadParameter("filter", "")
        lColumns = ReadParameter("columns", "")
        lExcludeColumns = ReadParameter("excludeColumns", "")
        lFormat = ReadParameter("format", "")

        WriteDataTable(New CliHelper(lPath).GetEmailServers(), lColumns, lExcludeColumns, lFilter, lFormat)
    End Sub

    Sub WriteReports()
        Dim lPath As String = String.Empty
        Dim lFormat As String = String.Empty
        Dim lColumns As String = String.Empty
        Dim lExcludeColumns As String = String.Empty
        Dim lFilter As String = String.Empty
        ValidateParameter("path")
        lPath = ReadParameter("path", "")

        lFilter = ReadParameter("filter", "")
        lColumns = ReadParameter("columns", "")
        lExcludeColumns = ReadParameter("excludeColumns", "")
        lFormat = ReadParameter("format", "")

        WriteDataTable(New CliHelper(lPath).GetReports(), lColumns, lExcludeColumns, lFilter, lFormat)
    End Sub

    Sub WriteLibraryReportDocuments()
        Dim lPath As String = String.Empty
        Dim lFormat As String = String.Empty
        Dim lColumns As String = String.Empty
        Dim lExcludeColumns As String = String.Empty
        Dim lFilter As String = String.Empty
        ValidateParameter("path")
        lPath = ReadParameter("path", "")

        lFilter = ReadParameter("filter", "")
        lColumns = ReadParameter("columns", "")
        lExcludeColumns = ReadParameter("excludeColumns", "")
        lFormat = ReadParameter("format", "")

        WriteDataTable(New CliHelper(lPath).GetLibraryReportDocuments(), lColumns, lExcludeColumns, lFilter, lFormat)
    End Sub

    ''' <summary>
    ''' Sets one new expiry on every library report document that matches filter. dryRun defaults to
    ''' true, and any value except exactly "false" only reports how many documents would change.
    ''' Nothing is written unless dryRun=false is given.
    ''' </summary>
    Sub UpdatedLibraryReportDocumentsExpiration()
        Dim lPath As String = String.Empty
        Dim lFilter As String = String.Empty
        Dim lFormat As String = String.Empty
        Dim lExpiration As DateTime
        Dim lDryRun As Boolean = True
        Dim lUpdatedCount As Integer = 0

        ValidateParameter("path")
        ValidateParameter("expiration")
        lPath = ReadParameter("path", "")
        lFilter = ReadParameter("filter", "")
        Dim lExpirationString As String = ReadParameter("expiration", "")
        lDryRun = ReadParameter("dryRun", "true") <> "false"

        ' Parse the date in dd/mm/yyyy format
        lExpiration = DateTime.ParseExact(lExpirationString, "dd/MM/yyyy", CultureInfo.InvariantCulture)

        Dim lCli As New CliHelper(lPath)

        ' Get the documents using CliHelper
        Dim lDocumentsDataTable = lCli.GetLibraryReportDocuments()

        ' Apply the filter to the DataTable
        Dim lDataView As New DataView(lDocumentsDataTable)
        ' The filter uses the same DataView expression syntax as the read modes. An empty filter
        ' selects every document.
        lDataView.RowFilter = lFilter
        lDocumentsDataTable = lDataView.ToTable()

        If lDocumentsDataTable.Rows.Count = 0 Then
            ConsoleMessage("No documents found to update.")
            Exit Sub
        End If

        If lDryRun Then
            ConsoleMessage($"{lDocumentsDataTable.Rows.Count} library report documents would be updated if dryRun=false.")
            Exit Sub
        End If

        ' Update the expiration date for each document
        For Each row As DataRow In lDocumentsDataTable.Rows
            Dim lDocumentId As String = row("Id").ToString()
            lCli.UpdateLibraryReportDocumentExpiry(lDocumentId, lExpiration)
            lUpdatedCount += 1
        Next

        ConsoleMessage($"{lUpdatedCount} library report documents updated.")
    End Sub

    ''' <summary>
    ''' path must be the repository file itself. The size is printed before and after
    ''' CliHelper.Optimise, so the difference shows how much space was reclaimed. FileInfo.Length
    ''' throws for a missing file, so a wrong path fails before the helper is created.
    ''' </summary>
    Sub Optimise()
        Dim lPath As String = String.Empty

        ValidateParameter("path")
        lPath = ReadParameter("path", "")

        Console.WriteLine($"Repository size: {New FileInfo(lPath).Length} bytes.")

        Dim lCliHelper As New CliHelper(lPath)
        lCliHelper.Optimise()

        Console.WriteLine($"Repository size: {New FileInfo(lPath).Length} bytes.")
    End Sub

    ''' <summary>
    ''' Deletes whole entity types from the repository, then removes Reference, Index and Content
    ''' rows that no longer belong to any entity, and finally compacts the file.
    ''' </summary>
    Sub CleanRepository()
        Dim lPath As String = String.Empty
        Dim lInclude As String = String.Empty
        Dim lIncludeList As New List(Of String)
        Dim lAvailableIncludes As String() = {
            "PastScheduledTaskExecution",
            "PastScheduledAlertTaskExecution",
            "PastScheduledSubscriptionTaskExecution",
            "PastRequestedTaskExecution",
            "PastInitiatedTaskExecution",
            "CreateReportDocumentRequest",
            "CreateReportDocumentsRequest",
            "ReportDocument"
        }
        ValidateParameter("path")
        lPath = ReadParameter("path", "")
        lInclude = ReadParameter("include", "")
        ' Without include, all eight types are removed.
        If String.IsNullOrEmpty(lInclude) Then
            ' Include all
            lIncludeList = lAvailableIncludes.ToList
        Else
            ' Parse the include values
            For Each lEntry In lInclude.Split(","c)
                ' Values must match the list exactly, including case, and are not trimmed. For
                ' example, "ReportDocument, PastRequestedTaskExecution" fails on the leading space
                ' of the second item. Repeating a value is rejected too.
                If Not lAvailableIncludes.Contains(lEntry) Then
                    Throw New Exception($"Unsupported include value '{lEntry}'")
                ElseIf lIncludeList.Contains(lEntry) Then
                    Throw New Exception($"Duplicate include value '{lEntry}")
                Else
                    lIncludeList.Add(lEntry)
                End If
            Next
        End If

        ' Proceed with the deletion of entities
        Using lConnection As New SQLiteConnection($"Data Source={lPath};Version=3")
            lConnection.Open()
            ' All the deletes share one transaction, so a failure before Commit leaves the
            ' repository as it was.
            Using lTransaction As SQLiteTransaction = lConnection.BeginTransaction
                Try
                    For Each lType As String In lIncludeList
                        Dim lCommand As SQLiteCommand

                        lCommand = lConnection.CreateCommand()
                        lCommand.Transaction = lTransaction
                        ' The type is bound as a parameter instead of being pasted into the SQL
                        ' text.
                        lCommand.CommandText = "DELETE FROM [Entity] WHERE Type=@Type"
                        lCommand.Parameters.AddWithValue("@Type", lType)
                        lCommand.ExecuteNonQuery()
                        ConsoleMessage($"Deleted {lType} entries")
                    Next

                    Dim lDeleteReferenceCommand As SQLiteCommand
                    lDeleteReferenceCommand = lConnection.CreateCommand()
                    lDeleteReferenceCommand.Transaction = lTransaction
                    ' The orphan cleanup runs after the entity deletes so that its subqueries see
                    ' them. A row is removed when no Entity row has the id it points to.
                    lDeleteReferenceCommand.CommandText = "DELETE FROM [Reference] WHERE (SELECT COUNT(*) FROM [Entity] WHERE [Id]=[Reference].[ReferencingEntityId])=0;"
                    ConsoleMessage("Cleaned Reference table")
                    lDeleteReferenceCommand.ExecuteNonQuery()

                    Dim lDeleteIndex = lConnection.CreateCommand()
                    lDeleteIndex.Transaction = lTransaction
                    lDeleteIndex.CommandText = "DELETE FROM [Index] WHERE (SELECT COUNT(*) FROM [Entity] WHERE [Entity].[Id]=[Index].[EntityId])=0;"
                    lDeleteIndex.ExecuteNonQuery()
                    ConsoleMessage("Cleaned Index table")

                    Dim lDeleteContent = lConnection.CreateCommand()
                    lDeleteContent.Transaction = lTransaction
                    lDeleteContent.CommandText = "DELETE FROM [Content] WHERE (SELECT COUNT(*) FROM [Entity] WHERE [Entity].[Id]=[Content].[EntityId])=0;"
                    lDeleteContent.ExecuteNonQuery()
                    ConsoleMessage("Cleaned Content table")

                    ' Commit the transaction
                    lTransaction.Commit()

                    ' VACUUM runs after Commit because SQLite cannot vacuum inside an open
                    ' transaction.
                    Dim lVacuumCommand As SQLiteCommand
                    lVacuumCommand = lConnection.CreateCommand()
                    lVacuumCommand.CommandText = "VACUUM;"
                    ConsoleMessage("Optimizing database")
                    lVacuumCommand.ExecuteNonQuery()
                Catch ex As Exception
                    ' The error is printed and rolled back but not rethrown, so this mode still
                    ' ends with a normal exit code after a failure.
                    ConsoleError($"Error - {ex}. Rolling back.")
                    ' In case of error, rollback the transaction
                    lTransaction.Rollback()
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' path is the repository file. The summary from CliHelper gets an extra Version column read
    ''' from the Meta table.
    ''' </summary>
    Sub WriteRepositorySummary()
        Dim lPath As String = String.Empty
        Dim lFormat As String = String.Empty
        ValidateParameter("path")
        lPath = ReadParameter("path", "")
        lFormat = ReadParameter("format", "")
        Dim lDataTable As DataTable = New CliHelper(lPath).GetRepositorySummary
        lDataTable.Columns.Add("Version", GetType(Long))
        ' Writing into Rows(0) requires the summary to return at least one row.
        lDataTable.Rows(0)("Version") = GetValue(lPath, "SELECT Version FROM Meta Limit 1")
        WriteDataTable(lDataTable, "", "", "", lFormat)
    End Sub

    ''' <summary>
    ''' Returns one row per entity type with the number of joined rows and the total content size,
    ''' largest first. The inner join leaves out types whose entities have no Content row. SQLite's
    ''' length() counts bytes for blobs but characters for text.
    ''' </summary>
    Public Function GetEntitiesDataTable(pRepositoryPath As String) As DataTable
        'type, count, bytes
        Dim lSql As String = "SELECT 
                    e.Type, 
                    COUNT(e.Id) AS Count, 
                    SUM(length(c.Content)) AS Bytes
                    FROM Entity e
                    JOIN Content c ON e.Id = c.EntityId
                    GROUP BY e.Type ORDER BY Bytes DESC;"
        Return GetDataTable(pRepositoryPath, lSql)
    End Function

    ''' <summary>
    ''' path is the repository file. The same per-type table is used by CollectLogs and as the
    ''' before-and-after comparison in CleanHistory.
    ''' </summary>
    Public Sub WriteEntities()
        Dim lPath As String = String.Empty
        Dim lFormat As String = String.Empty

        ValidateParameter("path")
        lPath = ReadParameter("path", "")
        lFormat = ReadParameter("format", "")


        WriteDataTable(GetEntitiesDataTable(lPath), "", "", "", lFormat)
    End Sub

    ''' <summary>
    ''' Rebuilds report permissions in a named workspace from a semicolon-separated file. Each line
    ''' holds the target kind, the principal kind (user or usergroup), the principal name, the
    ''' report name and a comma list of numeric permissions, for example
    ''' "report;usergroup;Finance;Monthly;0,1". Every line is resolved before any change is sent, so
    ''' a bad name stops the run with nothing changed.
    ''' </summary>
    Sub SyncAuthorizations()
        Dim lApiUrl As String = String.Empty
        Dim lApiKey As String = String.Empty
        Dim lManagementConnector As ApiConnector = Nothing
        Dim lWorkspaceName As String = String.Empty
        Dim lWorkspace As WorkspaceStructure = Nothing
        Dim lSourcePath As String = String.Empty
        Dim lRemoveAuthorizations As Boolean = False
        Dim lUserContainer As UserContainerStructure = Nothing
        Dim lUserCache As UserCache = Nothing
        Dim lUserGroupCache As UserGroupCache = Nothing
        Dim lReportCache As ReportCache = Nothing
        Dim lParts As String() = Nothing
        Dim lAuthorizations As New List(Of AuthorizationStructure)
        Dim lReportAuthorization As ReportAuthorizationStructure = Nothing
        Dim lPermissions As New List(Of ReportAuthorizationStructure.ReportPermission)

        ValidateParameter("apiurl")
        ValidateParameter("apikey")
        ValidateParameter("workspace")
        ValidateParameter("src")
        lApiUrl = ReadParameter("apiurl", "")
        lApiKey = ReadParameter("apikey", "")
        lWorkspaceName = ReadParameter("workspace", "")
        lSourcePath = ReadParameter("src", "")
        ' Convert.ToBoolean accepts "true" or "false" in any case and throws for anything else,
        ' such as "yes".
        lRemoveAuthorizations = Convert.ToBoolean(ReadParameter("removeauthorizations", "false"))

        lManagementConnector = New ApiConnector(lApiUrl, lApiKey)

        ' The user and group caches download their full lists here, once per run. Reports are
        ' fetched on demand.
        lUserCache = New UserCache(lManagementConnector)
        lUserGroupCache = New UserGroupCache(lManagementConnector)
        lReportCache = New ReportCache(lManagementConnector)

        For Each lEntry In lManagementConnector.GetWorkspaces("")
            ' Workspace names are compared case-insensitively, and the first match wins.
            If lEntry.Name.ToLower = lWorkspaceName.ToLower Then
                lWorkspace = lEntry
                Exit For
            End If
        Next
        If lWorkspace Is Nothing Then
            Throw New Exception($"A workspace named '{lWorkspaceName}' could not be found.")
        End If

        For Each lLine As String In File.ReadAllLines(lSourcePath)
            If lLine.Trim.Length = 0 Then
                Continue For
            End If
            lParts = lLine.Split(";"c)
            ' The principal is looked up before the target kind is checked. A line whose first
            ' field is not "report" is still validated against the caches, but it adds no
            ' authorization.
            Select Case lParts(1).ToLower
                Case "user"
                    lUserContainer = lUserCache.QueryUser(lParts(2))
                Case "usergroup"
                    lUserContainer = lUserGroupCache.QueryUserGroup(lParts(2))
                Case Else
                    Throw New Exception($"The user type '{lParts(1)}' is not supported.")
            End Select

            Select Case lParts(0).ToLower
                Case "report"
                    lReportAuthorization = New ReportAuthorizationStructure()
                    lReportAuthorization.Workspace = lWorkspace
                    lReportAuthorization.UserContainer = lUserContainer
                    lReportAuthorization.Report = lReportCache.QueryReport(lWorkspace, lParts(3))
                    ' The shared list is cleared for each line. ToArray copies it into a new
                    ' array, so each authorization keeps its own permissions.
                    lPermissions.Clear()
                    For Each lPermission In lParts(4).Split(","c)
                        ' Each permission must be a number from 0 to 255, because Convert.ToByte
                        ' throws outside that range. Enum.ToObject accepts numbers that match no
                        ' named permission.
                        lPermissions.Add(CType(System.Enum.ToObject(GetType(ReportAuthorizationStructure.ReportPermission), Convert.ToByte(lPermission)), ReportAuthorizationStructure.ReportPermission))
                    Next
                    lReportAuthorization.Permissions = lPermissions.ToArray
                    lAuthorizations.Add(lReportAuthorization)
            End Select
        Next

        ' With removeauthorizations=true, every existing authorization in the workspace is deleted
        ' before the new ones are saved. Principals and reports missing from the file lose their
        ' access.
        If lRemoveAuthorizations Then
            'Now remove
            For Each lEntry As AuthorizationStructure In lManagementConnector.GetAuthorizations(lWorkspace)
                lManagementConnector.Delete(lEntry.Id)
            Next
        End If
        'Now apply
        For Each lEntry As AuthorizationStructure In lAuthorizations
            lManagementConnector.Persist(lEntry)
        Next

    End Sub

    ''' <summary>
    ''' Maps lowercased user names to users, loaded once from the API in the constructor. Names that
    ''' differ only in case collapse to one entry, and the last one loaded wins.
    ''' </summary>
    Private Class UserCache
        Private ReadOnly Property Connector As ApiConnector
        Private ReadOnly Property UsersByName As New Dictionary(Of String, UserStructure)
        Friend Sub New(pConnector As ApiConnector)
            Connector = pConnector
            For Each lUser In pConnector.GetUsers("", "", "", "")
                UsersByName(lUser.Name.ToLower) = lUser
            Next
        End Sub
        ''' <summary>
        ''' Lookup ignores case and throws instead of returning Nothing, so an unknown name in the
        ''' source file stops the sync.
        ''' </summary>
        Friend Function QueryUser(pName As String) As UserStructure
            If Me.UsersByName.ContainsKey(pName.ToLower) Then
                Return Me.UsersByName(pName.ToLower)
            End If
            Throw New Exception($"A user named '{pName}' could not be found.")
        End Function
    End Class

    ''' <summary>
    ''' Same scheme as UserCache for user groups: loaded once, keyed by lowercased name, and
    ''' throwing on a miss.
    ''' </summary>
    Private Class UserGroupCache
        Private ReadOnly Property Connector As ApiConnector
        Private ReadOnly Property UserGroupsByName As New Dictionary(Of String, UserGroupStructure)
        Friend Sub New(pConnector As ApiConnector)
            Connector = pConnector
            For Each lUserGroup In pConnector.GetUserGroups("")
                UserGroupsByName(lUserGroup.Name.ToLower) = lUserGroup
            Next
        End Sub
        Friend Function QueryUserGroup(pName As String) As UserGroupStructure
            If Me.UserGroupsByName.ContainsKey(pName.ToLower) Then
                Return Me.UserGroupsByName(pName.ToLower)
            End If
            Throw New Exception($"A user group named '{pName}' could not be found.")
        End Function
    End Class

    ''' <summary>
    ''' Caches only the reports that have actually been asked for. A miss fetches the whole report
    ''' list of that workspace but keeps only the matching report, so each new name costs one API
    ''' call.
    ''' </summary>
    Private Class ReportCache
        Private ReadOnly Property Connector As ApiConnector
        Private ReadOnly Property Reports As New List(Of ReportStructure)
        Friend Sub New(pConnector As ApiConnector)
            Connector = pConnector
        End Sub
        Friend Function QueryReport(pWorkspace As WorkspaceStructure, pName As String) As ReportStructure
            For Each lReport In Me.Reports
                ' Cached reports are matched on workspace id as well as name, so reports with the
                ' same name in different workspaces do not get mixed up.
                If lReport.Workspace.Id = pWorkspace.Id AndAlso lReport.Name.ToLower = pName.ToLower Then
                    Return lReport
                End If
            Next
            For Each lReport In Connector.GetReports("", pWorkspace)
                If lReport.Name.ToLower = pName.ToLower Then
                    Me.Reports.Add(lReport)
                    Return lReport
                End If
            Next
            Throw New Exception($"A report named '{pName}' could not be found in workspace '{pWorkspace.Name}'.")
        End Function

    End Class

    ''' <summary>
    ''' Deploys selected entities from a workspace to a target server through the management API.
    ''' All seven parameters are required, and entityids is a comma-separated list of GUIDs, each of
    ''' which must parse or the run fails before any call.
    ''' </summary>
    Sub DeployContent()
        Dim lApiUrl As String = String.Empty
        Dim lApiKey As String = String.Empty
        Dim lWorkspaceId As Guid = Guid.Empty
        Dim lEntityIds As New List(Of Guid)
        Dim lTargetHost As String = String.Empty
        Dim lTargetPort As Int16 = Short.MinValue
        Dim lTargetProtocol As WebProtocol = Nothing

        ValidateParameter("apiurl")
        ValidateParameter("apikey")
        ValidateParameter("workspaceid")
        ValidateParameter("entityids")
        ValidateParameter("targethost")
        ValidateParameter("targetport")
        ValidateParameter("targetprotocol")
        lApiUrl = ReadParameter("apiurl", "")
        lApiKey = ReadParameter("apikey", "")
        lWorkspaceId = New Guid(ReadParameter("workspaceid", ""))
        For Each lEntry In ReadParameter("entityids", "").Split(","c)
            lEntityIds.Add(New Guid(lEntry))
        Next
        lTargetHost = ReadParameter("targethost", "")
        ' The port is read as Int16, so it must be between -32768 and 32767. For example, 8080
        ' works but 44300 throws an OverflowException. It is turned back into a string for the API
        ' call.
        lTargetPort = Convert.ToInt16(ReadParameter("targetport", ""))
        Select Case ReadParameter("targetprotocol", "").ToLower
            Case "http"
                lTargetProtocol = WebProtocol.Http
            Case "https"
                lTargetProtocol = WebProtocol.Https
            Case Else
                Throw New Exception($"The target protocol '{ReadParameter("targetprotocol", "")}' is not supported.")
        End Select
        Dim lResult As LocalizedDeploymentResultStructure = New ApiConnector(lApiUrl, lApiKey).DeploySelectedWorkspaceContent(lWorkspaceId, lTargetHost, CStr(lTargetPort), lTargetProtocol, lEntityIds.ToArray)
        ' Only a Failed result prints anything, followed by each notification message. A failed
        ' deployment is reported but not thrown, so the exit code stays normal.
        Select Case lResult.Type
            Case DeploymentResultType.Failed
                ConsoleError("The deployment failed (please see the 'deployment_log.htm' file) due to the following reason(s):")
                For Each lNotification In lResult.Notifications
                    ConsoleError(lNotification.Message)
                Next
        End Select
        lResult = Nothing
    End Sub

    ''' <summary>
    ''' Removes the same eight entity types as CleanRepository with no include option and no prompt,
    ''' then does the same orphan cleanup and VACUUM. No transaction is opened, so each statement is
    ''' committed on its own as it runs.
    ''' </summary>
    Public Sub MakeOnPrem()
        Dim lPath As String = String.Empty
        ValidateParameter("path")
        lPath = ReadParameter("path", "")
        Using lConnection As New SQLiteConnection($"Data Source={lPath};Version=3")
            lConnection.Open()
            Dim lDeleteSmartScheduleCommand = lConnection.CreateCommand()
            lDeleteSmartScheduleCommand.CommandText = "DELETE FROM [Entity] WHERE Type='PastScheduledTaskExecution'"
            lDeleteSmartScheduleCommand.ExecuteNonQuery()

            Dim lDeleteScheduledAlertCommand = lConnection.CreateCommand()
            lDeleteScheduledAlertCommand.CommandText = "DELETE FROM [Entity] WHERE Type='PastScheduledAlertTaskExecution';"
            lDeleteScheduledAlertCommand.ExecuteNonQuery()

            Dim lDeleteScheduledSubscriptionCommand = lConnection.CreateCommand()
            lDeleteScheduledSubscriptionCommand.CommandText = "DELETE FROM [Entity] WHERE Type='PastScheduledSubscriptionTaskExecution';"
            lDeleteScheduledSubscriptionCommand.ExecuteNonQuery()

            Dim lDeleteRequestedTaskCommand = lConnection.CreateCommand()
            lDeleteRequestedTaskCommand.CommandText = "DELETE FROM [Entity] WHERE Type='PastRequestedTaskExecution';"
            lDeleteRequestedTaskCommand.ExecuteNonQuery()

            Dim lDeleteInitiatedTaskCommand = lConnection.CreateCommand()
            lDeleteInitiatedTaskCommand.CommandText = "DELETE FROM [Entity] WHERE Type='PastInitiatedTaskExecution';"
            lDeleteInitiatedTaskCommand.ExecuteNonQuery()

            Dim lCreateReportDocumentRequestCommand = lConnection.CreateCommand()
            lCreateReportDocumentRequestCommand.CommandText = "DELETE FROM [Entity] WHERE Type='CreateReportDocumentRequest';"
            lCreateReportDocumentRequestCommand.ExecuteNonQuery()

            Dim lCreateReportDocumentRequest2Command = lConnection.CreateCommand()
            lCreateReportDocumentRequest2Command.CommandText = "DELETE FROM [Entity] WHERE Type='CreateReportDocumentsRequest';"
            lCreateReportDocumentRequest2Command.ExecuteNonQuery()

            Dim lRenderedDocumentCommand = lConnection.CreateCommand()
            lRenderedDocumentCommand.CommandText = "DELETE FROM [Entity] WHERE Type='ReportDocument';"
            lRenderedDocumentCommand.ExecuteNonQuery()

            Dim lDeleteReferenceCommand = lConnection.CreateCommand()
            lDeleteReferenceCommand.CommandText = "DELETE FROM [Reference] WHERE (SELECT COUNT(*) FROM [Entity] WHERE [Id]=[Reference].[ReferencingEntityId])=0;"
            lDeleteReferenceCommand.ExecuteNonQuery()

            Dim lDeleteIndex = lConnection.CreateCommand()
            lDeleteIndex.CommandText = "DELETE FROM [Index] WHERE (SELECT COUNT(*) FROM [Entity] WHERE [Entity].[Id]=[Index].[EntityId])=0;"
            lDeleteIndex.ExecuteNonQuery()

            Dim lDeleteContent = lConnection.CreateCommand()
            lDeleteContent.CommandText = "DELETE FROM [Content] WHERE (SELECT COUNT(*) FROM [Entity] WHERE [Entity].[Id]=[Content].[EntityId])=0;"
            lDeleteContent.ExecuteNonQuery()

            Dim lVacuumCommand As SQLiteCommand
            lVacuumCommand = lConnection.CreateCommand()
            lVacuumCommand.CommandText = "VACUUM;"
            lVacuumCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Deletes history older than maxAgeInDays through CliHelper.CleanHistory. It prints per-type
    ''' entity tables from before and after, then compacts the file. cleanDirection must be exactly
    ''' "backwards" or "forwards", and limit defaults to -1, which is passed straight through.
    ''' </summary>
    Public Sub CleanHistory()
        Dim lPath As String = String.Empty
        Dim lMaxAgeInDays As Integer = -1
        Dim lLimit As Integer = -1
        Dim lDirection As String = String.Empty
        Dim lIsBackwards As Boolean = True
        Dim lUseReducedLogging As Boolean = False
        ValidateParameter("path")
        lPath = ReadParameter("path", "")
        lDirection = ReadParameter("cleanDirection", "backwards")
        Select Case lDirection
            Case "backwards"
                lIsBackwards = True
            Case "forwards"
                lIsBackwards = False
            Case Else
                Throw New Exception($"Unsupported cleanDirection - {lDirection}")
        End Select
        lMaxAgeInDays = Integer.Parse(ReadParameter("maxAgeInDays", "30"))
        lLimit = Integer.Parse(ReadParameter("limit", "-1"))
        lUseReducedLogging = (ReadParameter("useReducedLogging", "false") = "true")

        ' An explicit dryRun=true is rejected, so no one mistakes a real clean for a preview. Any
        ' other value is ignored.
        If ReadParameter("dryRun", "false") = "true" Then
            Throw New Exception("The dryRun parameter is no longer available.")
        End If

        Dim lWriteConsole As Action(Of String) = Sub(msg As String)
                                                     Console.WriteLine($"{DateTime.Now.ToString("HH:mm:ss")}: {msg}")
                                                 End Sub
        Dim lTimer As Stopwatch = Stopwatch.StartNew()
        Console.WriteLine($"Repository size: {New FileInfo(lPath).Length} bytes.")
        ' The "before" snapshot must be taken before cleaning starts, so that the report shows
        ' what was removed.
        Dim lBeforeEntitiesDataTable As DataTable = GetEntitiesDataTable(lPath)
        Dim lCliHelper As New CliHelper(lPath)
        Dim lCancellationTokenSource = New CancellationTokenSource()

        ' Setting e.Cancel stops Ctrl+C from killing the process. It only cancels the token
        ' source, which is handed to the helper, so the run can end in a controlled way.
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               lCancellationTokenSource.Cancel()
                                           End Sub
        lCliHelper.CleanHistory(lCancellationTokenSource, lMaxAgeInDays, lLimit, lIsBackwards, lWriteConsole, lUseReducedLogging)
        ' After cancellation, the comparison and the optimise step are skipped. The message
        ' suggests running optimise separately.
        If lCancellationTokenSource.IsCancellationRequested Then
            lWriteConsole("Cancellation requested, exiting. If content was deleted and you intend to use this repository it may still benefit from running mode=optimize.")
            Exit Sub
        End If

        Dim lAfterEntitiesDataTable As DataTable = GetEntitiesDataTable(lPath)
        lWriteConsole($"Entities before:")
        ' Both tables go through the table renderer. An empty entity table, for example after
        ' everything was deleted, makes WriteFormattedTable throw, and the optimise step is then
        ' not reached.
        WriteDataTable(lBeforeEntitiesDataTable, "", "", "", "table")
        lWriteConsole($"Entities after:")
        WriteDataTable(lAfterEntitiesDataTable, "", "", "", "table")
        lWriteConsole($"Repository size: {New FileInfo(lPath).Length} bytes.")
        lWriteConsole("Performing optimise. This may take some time...")
        lCliHelper.Optimise()
        lWriteConsole("Optimise complete")
        lWriteConsole($"Repository size: {New FileInfo(lPath).Length} bytes.")
        lWriteConsole($"Process took {lTimer.Elapsed}")
    End Sub

    ''' <summary>
    ''' Asks CliHelper to remove expired content from the repository file, logging with time stamps.
    ''' dryRun defaults to true, and only the exact text "false" turns it off, so a plain run
    ''' changes nothing.
    ''' </summary>
    Public Sub RemoveExpiredContent()
        Dim lPath As String = String.Empty
        Dim lDryRun As Boolean = True
        ValidateParameter("path")
        lPath = ReadParameter("path", "")
        Dim lWriteConsole As Action(Of String) = Sub(msg As String)
                                                     Console.WriteLine($"{DateTime.Now.ToString("HH:mm:ss")}: {msg}")
                                                 End Sub
        If ReadParameter("dryRun", "true") = "false" Then
            lDryRun = False
        End If

        Dim lCliHelper As New CliHelper(lPath)
        lCliHelper.RemoveExpiredContent(lDryRun, lWriteConsole)

    End Sub

End Module
