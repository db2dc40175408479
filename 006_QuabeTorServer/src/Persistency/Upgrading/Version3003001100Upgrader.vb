' Records repository version 3003001100 in a transaction and afterwards recreates tables in the
' SQLite data-exchange database. The SQL it runs is the same embedded script resource that the
' 3003000100 upgrade runs, executed once more after the commit.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Exchange

Namespace Persistency.Upgrading
    '''=================================================================================================
    ''' <summary>
    ''' Allow removal of files and folders from target file package manifests. Detect content and group
    ''' changes and acknowledge request while the workspaces are online.
    ''' </summary>
    '''=================================================================================================
    Friend Class Version3003001100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        '''=============================================================================================
        ''' <summary>
        ''' Upgrades. 
        ''' </summary>
        '''=============================================================================================
        Friend Shared Sub Upgrade()
            ' The repository is opened at RuntimeContext.RepositoryPath; the two models come from
            ' the model resources for versions 3003000100 and 3003001100.
            Dim repository As New AbstractRepository(RuntimeContext.RepositoryPath)
            Dim model1 As New UpgraderEntityModel(My.Resources.BaseResources.Model_Version3003000100_xml)
            Dim model2 As New UpgraderEntityModel(My.Resources.BaseResources.Model_Version3003001100_xml)

            Using repository.CreateExclusiveWriteContext()
                repository.BeginTransaction()

                Try
                    ' Set the new version number.
                    repository.SetVersionNumber(3003001100L)
                    ' The version is durable from here on; the script below runs outside this
                    ' transaction, so a failure there does not undo the new version.
                    repository.CommitTransaction()

                Catch ex As Exception
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    repository.RollbackTransaction()
                    ' Throw rethrows the original exception, which also skips the table
                    ' recreation.
                    Throw
                End Try
            End Using

            ' Recreate tables.
            SqliteDataExchangeDatabase.ExecuteSql(My.Resources.BaseResources.Sql_Version3003000100RepositoryUpgrader_01_sql)
        End Sub

    End Class

End Namespace
