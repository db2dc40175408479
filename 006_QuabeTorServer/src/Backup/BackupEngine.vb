' Runs a background thread that repeatedly reads the backup configuration. When backups are active
' and due, it writes a date-stamped repository backup, records today as the last backup date, and
' deletes the oldest backup files beyond the configured keep count. StartEngine and StopEngine
' bracket that thread. Between cycles the thread polls a shared stop flag every half second, and
' StopEngine blocks until the loop exits.
Imports System.Threading

Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Services

Namespace Backup
	''' <summary>
	''' Represents a Backup Engine.
	''' </summary>
	Friend Class BackupEngine
#Region "Constructors"
		''' <summary>
		''' Creates a new instance of <see cref="BackupEngine"/>.
		''' </summary>
		Public Sub New()
			MyBase.New()

			'Nothing to do.

			Return
		End Sub
#End Region

#Region "Properties"
		''' <summary>
		''' A non-null CoreThread marks the engine as running, so repeated StartEngine calls, and
		''' StopEngine on a stopped engine, do nothing.
		''' </summary>
		Private Property CoreThread As Thread = Nothing
		Private Property IsStopRequested As Boolean = False

		Private Shared ReadOnly Property LogWriter As Logging.RawLogWriter = New Logging.RawLogWriter("BackupEngine")
#End Region

#Region "Methods"
		Friend Sub StartEngine()
			If (Me.CoreThread Is Nothing) Then
				LogWriter.WriteDebug("Starting Backup Engine.")

				Me.CoreThread = New Thread(AddressOf Me.Run)
				Me.CoreThread.Name = "BackupEngine.Run"
				Me.CoreThread.Start()
				Services.Metrics.Monitoring.Instance.IncrementThreadStart(Me.CoreThread.Name)

				LogWriter.WriteDebug("Backup Engine started.")
			End If
			Return
		End Sub

		Friend Sub StopEngine()
			If (Me.CoreThread IsNot Nothing) Then
				LogWriter.WriteDebug("Stopping Backup Engine.")

				' Join returns only after Run sees this flag, which can take up to half a second,
				' or longer if a backup or pruning pass is under way. The flag is cleared
				' afterwards so a later StartEngine starts cleanly.
				Me.IsStopRequested = True
				Me.CoreThread.Join()
				Me.CoreThread = Nothing
				Me.IsStopRequested = False

				LogWriter.WriteDebug("Backup Engine stopped.")
			End If
			Return
		End Sub

		Private Sub Run()
			Dim backupFileName As String = String.Empty
			Dim backupFileFullPath As String = String.Empty
			Dim backupDirectoryFilePaths As New List(Of String)
			Dim currentBackupConfiguration As Persistency.Entities.BackupConfiguration = Nothing
			Dim currentDestinationDirectoryPath As String = String.Empty

			While True
				currentBackupConfiguration = Persistency.Entities.BackupConfiguration.Read()
				' The configuration is re-read every cycle, so changes take effect without
				' restarting the engine.
				If (currentBackupConfiguration.IsActive AndAlso Date.Now >= currentBackupConfiguration.CalculateNextExecutionDateTimeLcl()) Then
					LogWriter.WriteInformation("Creating Backup.")
					Try
						currentDestinationDirectoryPath = currentBackupConfiguration.DestinationDirectoryPath
						If Not currentDestinationDirectoryPath.EndsWith("\") Then
							currentDestinationDirectoryPath = currentDestinationDirectoryPath + "\"
						End If
						If Not System.IO.Directory.Exists(currentDestinationDirectoryPath) Then
							System.IO.Directory.CreateDirectory(currentDestinationDirectoryPath)
						End If
						' The name carries only the day in yyyyMMdd form, so a second backup on
						' the same day targets the same path.
						backupFileName = "QuabeTor_RepositoryBackup_" + Date.Today.ToString("yyyyMMdd") + ".bak"
						backupFileFullPath = currentDestinationDirectoryPath + backupFileName
						If currentBackupConfiguration.CompressToZipFiles Then
							backupFileFullPath = backupFileFullPath + ".zip"
						End If

						LogWriter.WriteDebug("Saving Backup to '" + backupFileFullPath + "'.")
						RuntimeContext.Repository.Backup(backupFileFullPath, backupFileName, currentBackupConfiguration.CompressToZipFiles)
						' The recorded value is today's date at midnight, not the current time.
						RuntimeContext.Repository.PatchEntity(currentBackupConfiguration, New Persistency.Patching.EntityPropertyPatchInstruction(currentBackupConfiguration, "LastGeneratedBackupDateTimeLcl", Date.Today))

						LogWriter.WriteInformation("Backup created successfully.")
					Catch ex As Exception
						LogWriter.WriteException(ex, "")
					End Try

					Try
						LogWriter.WriteInformation("Removing old backups...")
						' Each pass deletes only the path that sorts first. Names differ only in
						' the yyyyMMdd part and an optional .zip, so that path is the oldest. With
						' a keep count of 3 and 5 files, two passes delete the two oldest.
						While True
							With backupDirectoryFilePaths
								.Clear()
								.AddRange(System.IO.Directory.GetFiles(currentDestinationDirectoryPath, "QuabeTor_RepositoryBackup_*.bak"))
								.AddRange(System.IO.Directory.GetFiles(currentDestinationDirectoryPath, "QuabeTor_RepositoryBackup_*.bak.zip"))
								If (.Count <= currentBackupConfiguration.NumberOfBackupsToKeep) Then
									Exit While
								End If
							End With
							System.IO.File.Delete(backupDirectoryFilePaths.Select(Function(qBackupFilePath As String) qBackupFilePath).OrderBy(Function(qBackupFilePath As String) qBackupFilePath).First())
						End While
						LogWriter.WriteInformation("Old backups removed successfully.")
					Catch ex As Exception
						LogWriter.WriteException(ex, "")
					End Try
				End If

				' Sixty half-second sleeps give roughly 30 seconds between checks.
				For Index = 1 To 60
					If Me.IsStopRequested Then
						Exit While
					End If
					Thread.Sleep(TimeSpan.FromSeconds(0.5))
				Next
			End While

			Return
		End Sub
#End Region
	End Class
End Namespace
