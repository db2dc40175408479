Imports System.Diagnostics
Imports System.IO
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime

''' <summary>
''' A root folder whose repository the server's own start creates (RuntimeContext.Initialize,
''' without its engines and HTTP), filled with one entity of each kind the CLI lists, and the CLI
''' run on it as a process, as a user runs it.
''' </summary>
Public Class CliRepository
  Implements IDisposable

  Public ReadOnly Property Root As String = Path.Combine(Path.GetTempPath(), "quabetor-cli-" & Guid.NewGuid().ToString("N"))

  Public ReadOnly Property RepositoryPath As String
    Get
      Return Path.Combine(Root, "Data", "Repository.db")
    End Get
  End Property

  Public Sub New()
    RuntimeContext.Initialize(RuntimeType.HostApplication, Root)
    Dim lRepository = RuntimeContext.Repository
    Dim lWorkspace = lRepository.QueryEntities(Of Workspace)().First()
    Persist(New SmtpEMailServer With {.Name = "Mail", .Host = "localhost", .SenderEMailAddress = "reports@example.com", .ReplyToEMailAddress = "office@example.com"})
    Persist(New OdbcDatasource With {.Workspace = lWorkspace, .Name = "Sales", .ConnectionString = QuabeTor.Server.Data.EncryptedString.FromPlainText("DSN=Sales")})
    Dim lReport As New XmlReport With {.Workspace = lWorkspace, .Name = "Monthly Sales"}
    Persist(lReport)
    Dim lTask As New Task With {.Workspace = lWorkspace, .Name = "Nightly"}
    lTask.ExecutionPlans.Add(New ExecutionPlan With {.IsActive = True})
    Persist(lTask)
    For lDays = 1 To 3
      Persist(New PastScheduledTaskExecution With {.Workspace = lWorkspace, .Task = lTask, .Report = lReport, .Result = If(lDays = 1, PastTaskExecution.PastTaskExecutionResult.Failed, PastTaskExecution.PastTaskExecutionResult.Success),
        .StartDateTimeUtc = Date.UtcNow.AddDays(-lDays * 20), .EndDateTimeUtc = Date.UtcNow.AddDays(-lDays * 20).AddSeconds(5),
        .Log = New ExecutionLog(New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.None, QuabeTor.Server.Data.Notification.NotificationType.Information, "Execution.Started", {}))})
    Next
    Persist(New LibraryReportDocument With {.Workspace = lWorkspace, .OriginName = "Monthly Sales", .Title = "Sales", .FileType = QuabeTor.Server.Io.FileType.CsvFile,
      .Content = Text.Encoding.UTF8.GetBytes("a;b"), .ExpirationDateTimeUtc = Date.UtcNow.AddDays(-1)})
  End Sub

  Private Shared Sub Persist(pEntity As QuabeTor.Server.Persistency.RootEntity)
    Dim lResult = RuntimeContext.Repository.PersistEntity(pEntity)
    If Not lResult.Success Then Throw New Exception(pEntity.GetType().Name & ": " & lResult.Type.ToString() & " " & lResult.Exception?.ToString() & If(lResult.ValidationResult Is Nothing, "", 
      String.Join("; ", lResult.ValidationResult.ValidationMessages.Select(Function(q) q.Entity?.GetType().Name & " " & q.Content?.GetLocalizedText(RuntimeContext.GetLanguageDictionary("en"))))))
  End Sub

  ''' <summary>
  ''' Runs QuabeTor.Cli.exe in the root folder (where the server's log writer puts its Logs) with
  ''' the arguments; returns its exit code, output and error output.
  ''' </summary>
  Public Function Run(ParamArray pArguments As String()) As (ExitCode As Integer, Output As String, [Error] As String)
    Dim lInfo As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QuabeTor.Cli.exe") & """ " & String.Join(" ", pArguments.Select(Function(q) """" & q & """"))) With {
      .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .RedirectStandardInput = True, .WorkingDirectory = Root}
    lInfo.EnvironmentVariables("MONO_IOMAP") = "all"
    Using lProcess = Process.Start(lInfo)
      lProcess.StandardInput.Close()
      Dim lError = lProcess.StandardError.ReadToEndAsync()
      Dim lOutput = lProcess.StandardOutput.ReadToEnd()
      lProcess.WaitForExit()
      Return (lProcess.ExitCode, lOutput, lError.Result)
    End Using
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    Try
      Directory.Delete(Root, True)
    Catch
    End Try
  End Sub

End Class
