Imports QuabeTor.Server.FeatureFlags
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Services.Metrics
Imports QuabeTor.Server.Threading
Imports QuabeTor.Server.IO
Imports System.IO
Imports QuabeTor.Server.Configuration
Namespace Logging
	''' <summary>Writes raw entries into the old text file based log. This class does not implement specific functions for writing worker entries or audit records, that is handled by the higher level classes.</summary>
	Friend Class RawLogWriter
		Private _ComponentName As String = String.Empty

		''' <summary>
		''' Only used when a file already exists at this path. Otherwise entries go to the daily
		''' file.
		''' </summary>
		Private Shared LogFilePathForTest As String = String.Empty

#Region "Internal properties"

		''' <summary>Holds the name of the component that owns this instnace.</summary>
		Private ReadOnly Property ComponentName As String
			Get
				Return _ComponentName
			End Get
		End Property

		''' <summary>
		''' Shared by every instance, so appends from all components in the process go through one
		''' lock.
		''' </summary>
		Private Shared ReadOnly Property Lock As New Lockable

#End Region

#Region "Constructors"

		''' <summary>Creates a new instance.</summary>
		''' <param name="pComponentName">The name of the component that owns this instnace.
		''' This component name will be written into each log record.</param>
		Friend Sub New(pComponentName As String)
			MyBase.New
			_ComponentName = pComponentName
		End Sub

#End Region

#Region "Internal methods"

		Friend Shared Sub RegisterLogFilePathForTest(pLogFilePathForTest As String)
			LogFilePathForTest = pLogFilePathForTest
		End Sub

#End Region

#Region "Private methods"

		''' <summary>
		''' Returns the test path only if that file exists. Otherwise it returns Logs\yyyy-MM-dd.txt
		''' under RootDirectoryPath, named from the local date, so a new file starts each day. The
		''' folder and an empty file are created when missing.
		''' </summary>
		Private Shared Function EnsureFileExistence() As String
			If File.Exists(LogFilePathForTest) Then
				Return LogFilePathForTest
			Else
				Dim lLogFilePath As String = Path.Combine(RuntimeContext.RootDirectoryPath,
														  "Logs",
														  $"{Date.Now.ToString("yyyy-MM-dd")}.txt")


				If Directory.Exists(Path.Combine(RuntimeContext.RootDirectoryPath, "Logs")) = False Then
					Directory.CreateDirectory(Path.Combine(RuntimeContext.RootDirectoryPath, "Logs"))
				End If

				If File.Exists(lLogFilePath) = False Then
					' File.Create returns an open stream. Closing it at once lets the following
					' append open the file.
					File.Create(lLogFilePath).Close()
				End If

				Return lLogFilePath
			End If
		End Function

		''' <summary>Writes a raw record.</summary>
		''' <param name="pEntry">The message to be written into the raw log file.</param>
		Private Sub WriteEntry(pEntry As String)
			' The existence check and file creation also run inside the lock, so two threads of
			' this process cannot both try to create the file.
			Using Lock.CreateLock
				File.AppendAllLines(EnsureFileExistence(), {pEntry})
			End Using
		End Sub

		''' <summary>Writes a log entry.</summary>
		''' <param name="pType">The type of the message.</param>
		''' <param name="pMessage">The message to be written to the log.</param>
		Private Sub WriteEntry(pType As String, pMessage As String)
			' One tab-separated line per entry: timestamp, runtime id, version, thread id padded
			' to 5, component padded to 20, type padded to 20, message. Environment.NewLine in the
			' message becomes ☼ so the entry stays on one line.
			WriteEntry($"{Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")}" & vbTab &
					   $"{RuntimeContext.Id.ToString()}" & vbTab &
					   $"{RuntimeContext.VersionCaption}" & vbTab &
					   $"{System.Threading.Thread.CurrentThread.ManagedThreadId.ToString().PadRight(5)}" & vbTab &
					   $"{ComponentName.PadRight(20)}" & vbTab &
					   $"{pType.PadRight(20)}" & vbTab &
					   $"{pMessage.Replace(Environment.NewLine, "☼")}")

			' Runs after the file write. The enhanced logger receives the message unaltered, and
			' the counter is keyed by the entry type.
			EnhancedTaskExecutionLogger.Instance.Write(NameOf(RawLogWriter), Function() New With {.Component = ComponentName, .Type = pType, .Message = pMessage})
			Monitoring.Instance.IncrementLogTotal(pType)
		End Sub

		''' <summary>
		''' Looks only at the exception and its direct inner exception. Returns Nothing for any
		''' other type.
		''' </summary>
		Private Function GetFusionLog(pException As Exception) As String
			If TypeOf pException Is FileLoadException Then
				Return DirectCast(pException, FileLoadException).FusionLog
			ElseIf TypeOf pException Is FileNotFoundException Then
				Return DirectCast(pException, FileNotFoundException).FusionLog
			ElseIf TypeOf pException.InnerException Is FileLoadException Then
				Return DirectCast(pException.InnerException, FileLoadException).FusionLog
			ElseIf TypeOf pException.InnerException Is FileNotFoundException Then
				Return DirectCast(pException.InnerException, FileNotFoundException).FusionLog
			Else
				Return Nothing
			End If

		End Function

#End Region

#Region "Internal methods"

		''' <summary>Writes debug type raw record.</summary>
		''' <param name="pMessage">The message of the entry.</param>
		Friend Sub WriteDebug(pMessage As String)
			' Debug entries are dropped entirely unless debug mode is on.
			If RuntimeContext.IsDebugModeEnabled Then
				WriteEntry("DEBUG", pMessage)
			End If
		End Sub

		''' <summary>Writes exception type raw record.</summary>
		''' <param name="pException">The exception to write</param>
		Friend Overloads Sub WriteDebugException(pMessage As String, pException As Exception)
			If RuntimeContext.IsDebugModeEnabled Then
				WriteExceptionAndMessage("EXCEPTION", pException, pMessage)
			End If
		End Sub

		''' <summary>Writes information type raw record.</summary>
		''' <param name="pMessage">The message of the entry.</param>
		Friend Sub WriteInformation(pMessage As String)
			WriteEntry("INFORMATION", pMessage)
		End Sub

		''' <summary>Writes warning type raw record.</summary>
		''' <param name="pMessage">The message of the entry.</param>
		Friend Overloads Sub WriteWarning(pMessage As String)
			WriteEntry("WARNING", pMessage)
		End Sub

		''' <summary>Writes warning type raw record.</summary>
		''' <param name="pException">The exception to write</param>
		Friend Overloads Sub WriteWarning(pException As Exception, Optional pPreMessage As String = "")
			WriteExceptionAndMessage("WARNING", pException, pPreMessage)
		End Sub

		''' <summary>Writes exception type raw record.</summary>
		''' <param name="pException">The exception to write</param>
		Friend Overloads Sub WriteException(pException As Exception, Optional pPreMessage As String = "")
			WriteExceptionAndMessage("EXCEPTION", pException, pPreMessage)
		End Sub

		''' <summary>
		''' The inner exception contributes only its message and type, not its stack trace. A fusion
		''' log, when present, is written as a second entry of the same type. pException must not be
		''' Nothing.
		''' </summary>
		Public Sub WriteExceptionAndMessage(pType As String, pException As Exception, Optional pPreMessage As String = "")
			Dim lPreMessage As String = String.Empty
			Dim lStackTrace As String = String.Empty

			If String.IsNullOrEmpty(pPreMessage) = False Then lPreMessage = $"{pPreMessage} - "

			' StackTrace is Nothing for an exception that was never thrown.
			lStackTrace = If(pException.StackTrace Is Nothing, String.Empty, pException.StackTrace)
			' CRLF is replaced first, so a Windows line break becomes one "\n" rather than two.
			lStackTrace = lStackTrace.Replace(Environment.NewLine, "\n").Replace(vbCr, "\n").Replace(vbLf, "\n")

			If pException.InnerException Is Nothing Then
				WriteEntry(pType, $"{lPreMessage}{pException.Message} ({pException.GetType().FullName}): {lStackTrace}")
			Else
				WriteEntry(pType, $"{lPreMessage}{pException.Message} ({pException.GetType().FullName}) " &
								  $"(INNER EXCEPTION: {pException.InnerException.Message} ({pException.InnerException.GetType().FullName})): " &
								  $"{lStackTrace}")
			End If

			Dim lFusionLog As String = GetFusionLog(pException)

			If String.IsNullOrEmpty(lFusionLog) = False Then
				WriteEntry(pType, $"FusionLog for previous error: {lFusionLog}")
			End If

		End Sub

#End Region

	End Class

End Namespace
