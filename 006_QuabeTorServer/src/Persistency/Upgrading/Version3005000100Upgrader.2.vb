' Records repository version 3005000100 in a transaction, then rebuilds the EMailedReports table
' of the SQLite data-exchange database by dropping and recreating it. The table work runs after
' the commit and outside the transaction, so it only runs once the version has been stored.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Exchange

Namespace Persistency.Upgrading
	'''=================================================================================================
	''' <summary>
	''' Adjust table EMailedReports.
	''' </summary>
	'''=================================================================================================
	Friend Class Version3005000100Upgrader
		Inherits VersionSpecificRepositoryUpgrader

		'''=============================================================================================
		''' <summary>
		''' Upgrades. 
		''' </summary>
		'''=============================================================================================
		Friend Shared Sub Upgrade()
			Dim repository As New AbstractRepository(RuntimeContext.RepositoryPath)

			Using repository.CreateExclusiveWriteContext()
				repository.BeginTransaction()

				Try
					' Set the new version number.
					repository.SetVersionNumber(3005000100L)
					repository.CommitTransaction()

				Catch ex As Exception
					LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
					repository.RollbackTransaction()
					' Rethrowing also skips the table rebuild below.
					Throw
				End Try
			End Using

			' Recreate table EMailedReports.
			SqliteDataExchangeDatabase.ExecuteSql("DROP TABLE IF EXISTS EMailedReports;")
			' Dropping and then creating leaves an empty table with six columns: DateTimeUtc,
			' EMailAddress, Report, Task, Workspace and Subject. Any earlier rows are lost.
			SqliteDataExchangeDatabase.ExecuteSql("CREATE TABLE EMailedReports (DateTimeUtc DATETIME,EMailAddress TEXT, Report TEXT, Task TEXT, Workspace TEXT, Subject TEXT);")
		End Sub

	End Class

End Namespace
