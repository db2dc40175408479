' Holds the single stored set of backup settings and works out when the next backup is due, in
' local time. Read loads the stored instance. The instance method returns DateTime.MaxValue when
' backups are inactive; otherwise it passes the last backup date and the frequency to the shared
' calculation.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime

Namespace Persistency.Entities
Friend Class BackupConfiguration : Inherits SingletonEntity
	Friend Enum BackupConfigurationFrequency As Byte
		Daily
		Weekly
		Monthly
	End Enum

	<EntityProperty()> Friend Property IsActive As Boolean = False
	<EntityProperty()> Friend Property Frequency As BackupConfigurationFrequency = BackupConfigurationFrequency.Daily
	<EntityProperty()> Friend Property DestinationDirectoryPath As String = String.Empty
	<EntityProperty()> Friend Property NumberOfBackupsToKeep As Int16 = 5
	<EntityProperty()> Friend Property CompressToZipFiles As Boolean = False
	''' <summary>
	''' The default DateTime.MaxValue means no backup has been made yet, which selects the first-run
	''' rules in the calculation.
	''' </summary>
	<EntityProperty({EntityPropertyFeature.InsertedOnly})> Friend Property LastGeneratedBackupDateTimeLcl As NeutralDayDateTime = DateTime.MaxValue

	Friend Shared Function Read() As BackupConfiguration
		' Returns Nothing if no configuration has been stored.
		Return RuntimeContext.Repository.QueryEntities(Of BackupConfiguration)().FirstOrDefault()
	End Function

	Friend Function CalculateNextExecutionDateTimeLcl() As DateTime
		If Not IsActive Then Return (DateTime.MaxValue)

		Return CalculateNextExecutionDateTimeLcl(LastGeneratedBackupDateTimeLcl, Frequency)
	End Function

	Friend Shared Function CalculateNextExecutionDateTimeLcl(pLastBackupDateTimeLcl As DateTime, pFrequency As BackupConfigurationFrequency) As DateTime
		Dim lTempDateTime As Date

		' First backup: Daily starts today; Weekly starts today if it is Monday, otherwise on the
		' next Monday; Monthly starts today if it is the 1st, otherwise on the 1st of next month.
		If pLastBackupDateTimeLcl = Date.MaxValue Then
			Select Case pFrequency
				Case BackupConfigurationFrequency.Daily
					Return (DateTime.Today)

				Case BackupConfigurationFrequency.Weekly
					lTempDateTime = DateTime.Today
					Do
						If lTempDateTime.DayOfWeek = DayOfWeek.Monday Then Exit Do
						lTempDateTime = lTempDateTime.AddDays(1)
					Loop

					Return (lTempDateTime)

				Case BackupConfigurationFrequency.Monthly
					If Date.Today.Day = 1 Then
						Return (DateTime.Today)
					Else
						Return (New Date((Date.Today.AddMonths(1)).Year, (Date.Today.AddMonths(1)).Month, 1))
					End If
			End Select
		Else
			' Later backups start from the day after the last one. Weekly then advances to a
			' Monday, so a backup on Monday leads to the next Monday; Monthly advances to a 1st,
			' so a backup on the 1st leads to the 1st of the next month.
			Select Case pFrequency
				Case BackupConfigurationFrequency.Daily
					Return (pLastBackupDateTimeLcl.AddDays(1))

				Case BackupConfigurationFrequency.Weekly
					lTempDateTime = pLastBackupDateTimeLcl.AddDays(1)
					Do
						If lTempDateTime.DayOfWeek = DayOfWeek.Monday Then Exit Do
						lTempDateTime = lTempDateTime.AddDays(1)
					Loop

					Return (lTempDateTime)

				Case BackupConfigurationFrequency.Monthly
					lTempDateTime = pLastBackupDateTimeLcl.AddDays(1)
					Do
						If lTempDateTime.Day = 1 Then Exit Do
						lTempDateTime = lTempDateTime.AddDays(1)
					Loop

					Return (lTempDateTime)
			End Select
		End If

		' Reached only when pFrequency is not one of the three enum values.
		Throw New Exception("The next time for a backup could not be calculated.")
	End Function
End Class
End Namespace
