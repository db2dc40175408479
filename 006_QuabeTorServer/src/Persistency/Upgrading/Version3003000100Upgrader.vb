' Records repository version 3003000100 in its own transaction, then runs an embedded SQL script
' against the SQLite data-exchange database to recreate tables. The script runs after the Using
' block ends, outside both the transaction and the exclusive write context.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Exchange

Namespace Persistency.Upgrading
    '''=================================================================================================
    ''' <summary>
    ''' Improve the incremental backup candidate identification process.
    ''' </summary>
    '''=================================================================================================
    Friend Class Version3003000100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        '''=============================================================================================
        ''' <summary>
        ''' Upgrades. 
        ''' </summary>
        '''=============================================================================================
        Friend Shared Sub Upgrade()
            ' Both entity models are loaded from embedded XML resources before the write context
            ' is opened.
            Dim repository As New AbstractRepository(RuntimeContext.RepositoryPath)
            Dim model1 As New UpgraderEntityModel(My.Resources.BaseResources.Model_Version3002001100_xml)
            Dim model2 As New UpgraderEntityModel(My.Resources.BaseResources.Model_Version3003000100_xml)

            Using repository.CreateExclusiveWriteContext()
                repository.BeginTransaction()

                Try
                    ' Set the new version number.
                    repository.SetVersionNumber(3003000100L)
                    ' Once committed, the version stays at 3003000100 even if the SQL script below
                    ' fails, since the script is not part of this transaction.
                    repository.CommitTransaction()

                Catch ex As Exception
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    repository.RollbackTransaction()
                    ' Rethrowing skips the SQL script, so the tables are only recreated after a
                    ' successful commit.
                    Throw
                End Try
            End Using

            ' Recreate tables.
            SqliteDataExchangeDatabase.ExecuteSql(My.Resources.BaseResources.Sql_Version3003000100RepositoryUpgrader_01_sql)
        End Sub

    End Class

End Namespace
