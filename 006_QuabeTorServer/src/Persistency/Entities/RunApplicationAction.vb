' Runs an external program as a task action. It evaluates the path and argument expressions,
' optionally runs the program as a given Windows user, and repeats the run while the exit code is
' non-zero, up to the configured retry count. It throws if the last run still fails. A text
' summary of the path, arguments and retry count is kept in the current TaskExecutionContext. The
' finished log entry attaches that summary, so ExecuteAction must run before
' CreateFinishedExecutionLogEntry for the summary to be complete.
Option Strict On
Option Explicit On

Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Platform.Windows
Imports QuabeTor.Server.Execution.ExecutionLogEntry
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Runtime

Imports System.Diagnostics

Namespace Persistency.Entities


    <Action(ActionHierarchyType.FullActionHierarchy)>
    Friend Class RunApplicationAction
        Inherits Action

        ''' <summary>
        ''' Parameterless constructor for serialization support.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.ApplicationPath = Nothing
            Me.Arguments = Nothing
            Me.RunAsSpecificUser = False
            Me.RunAsCredentials = Nothing
            Me.MaximumNumberOfRetries = 0
        End Sub


        <EntityProperty>
        Friend Property ApplicationPath As Expression


        <EntityProperty>
        Friend Property Arguments As Expression


        <EntityProperty>
        Friend Property RunAsSpecificUser As Boolean


        <EntityProperty>
        Friend Property RunAsCredentials As Credentials


        <EntityProperty>
        Friend Property MaximumNumberOfRetries As Short


        ''' <summary>
        ''' The summary lives in the current task execution context under a fixed key rather than on
        ''' the instance, so the entity itself holds no per-run state.
        ''' </summary>
        Private Property CachedExecutionLogEntryAdditionalInformation As String
            Get
                Return CStr(TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation"))
            End Get

            Set(value As String)
                TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = value
            End Set
        End Property


        Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
            MyBase.CollectValidationMessages(pResult)

            If Me.ApplicationPath Is Nothing Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("ApplicationPath"))
            ' Credentials are only required when RunAsSpecificUser is set. Arguments are optional.
            If Me.RunAsSpecificUser AndAlso Me.RunAsCredentials Is Nothing Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("RunAsCredentials"))
        End Sub

        Friend Overrides Function GetFormattedActionCaption() As LocalizableString
            Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"))
        End Function

        Friend Overrides Function ExecuteAction() As Boolean
            'The application.
            Dim lApplication As String = String.Empty

            'The arguments.
            Dim lArguments As String = String.Empty

            'The process start information.
            Dim lProcessStartInfo As ProcessStartInfo = Nothing

            'The runtime process.
            Dim lProcess As Process = Nothing

            'Counts the retries.
            Dim lRetries As Short = 0

            'The windows account.
            Dim lWindowsAccount As WindowsAccount = Nothing

            'Get the application.
            lApplication = Me.ApplicationPath.EvaluateScalar(Of String)()
            ' Without an Arguments expression the process starts with an empty argument string.
            If Me.Arguments IsNot Nothing Then lArguments = Me.Arguments.EvaluateScalar(Of String)()

            'Setup execution log entry additional information.
            Me.CachedExecutionLogEntryAdditionalInformation = "APPLICATION PATH" + Environment.NewLine + lApplication
            ' Example: path "C:\t\a.exe" with arguments "-x" yields "APPLICATION PATH", the path,
            ' a blank line, "ARGUMENTS" and "-x", each on its own line.
            If lArguments <> String.Empty Then Me.CachedExecutionLogEntryAdditionalInformation = Me.CachedExecutionLogEntryAdditionalInformation + Environment.NewLine + Environment.NewLine + "ARGUMENTS" + Environment.NewLine + lArguments

            'Create the process.
            lProcessStartInfo = New ProcessStartInfo()
            With lProcessStartInfo
                .FileName = lApplication
                .Arguments = lArguments
                ' The program runs in its own directory, so relative paths it uses resolve there.
                .WorkingDirectory = IoSupporter.GetDirectoryPath(lApplication)
                ' UseShellExecute must be False for the stream redirection below and for starting
                ' under other credentials.
                .UseShellExecute = False

                If Me.RunAsSpecificUser Then
                    ' WindowsAccount supplies the domain, name and password that are placed on the
                    ' start info.
                    lWindowsAccount = New WindowsAccount(Me.RunAsCredentials.Username, Me.RunAsCredentials.Password.PlainText)

                    .Domain = lWindowsAccount.Domain
                    .UserName = lWindowsAccount.Name
                    .PasswordInClearText = lWindowsAccount.Password
                End If

                .RedirectStandardError = True
                .RedirectStandardInput = True
                .RedirectStandardOutput = True
            End With

            'Start the process and retry as many times as stated.
            Try
                ' The loop runs at most MaximumNumberOfRetries + 1 times. With a maximum of 2 and
                ' exit codes 1, 1, 1, lRetries goes 1, 2, 3 and the loop stops at 3. A maximum of
                ' 0 or below means one attempt.
                Do
                    ' The previous attempt's process is disposed before the variable is reused.
                    ' The final one is disposed in Finally.
                    If lProcess IsNot Nothing Then lProcess.Dispose()

                    'Start and wait for the process.
                    lProcess = Process.Start(lProcessStartInfo)
                    ' Closing standard input gives the child an end of input, so it cannot wait
                    ' forever on a read.
                    lProcess.StandardInput.Close()
                    ' Reading output and error asynchronously keeps both pipes drained, so a full
                    ' buffer cannot stall the child while WaitForExit blocks.
                    lProcess.BeginOutputReadLine()
                    lProcess.BeginErrorReadLine()
                    lProcess.WaitForExit()

                    'Check exit code and retry, if necessary.
                    If lProcess.ExitCode = 0 Then Exit Do

                    'Increment retries.
                    lRetries += 1S
                Loop While lRetries <= Me.MaximumNumberOfRetries

                'Throw exception, if the process did not finish successfully.
                If lProcess.ExitCode <> 0 Then Throw New Exception("Process returned exit code " + lProcess.ExitCode.ToString() + " and the maximum number of retries have been exceeded.")
            Finally
                If lProcess IsNot Nothing Then lProcess.Dispose()
            End Try

            'Add retries to execution log entry, if necessary.
            If lRetries > 0 Then Me.CachedExecutionLogEntryAdditionalInformation = Me.CachedExecutionLogEntryAdditionalInformation + Environment.NewLine + Environment.NewLine + "NUMBER OF RETRIES" + Environment.NewLine + lRetries.ToString()

            'Return a success code.
            Return True
        End Function

        ''' <summary>
        ''' The start entry opens a log group that the finished entry closes, so both overrides must
        ''' keep matching indent types.
        ''' </summary>
        Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
            Return New ExecutionLogEntry(ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, "[@" + LocalizationSupporter.GetEntityTypeRootNamespace(Me) + ".Notification.RunningApplication.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
        End Function

        Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
            ' The cached summary is read here, after ExecuteAction has filled it in the same task
            ' context.
            Return New ExecutionLogEntry(ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, "[@" + LocalizationSupporter.GetEntityTypeRootNamespace(Me) + ".Notification.FinishedRunningApplication.Message@]", New LocalizableString() {}, Me.CachedExecutionLogEntryAdditionalInformation, String.Empty)
        End Function
    End Class


End Namespace
