' Moves the repository to version 3004005100 by writing that version number alone; no entity data
' is converted. The write happens in a transaction under an exclusive write context.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
    '''=================================================================================================
    ''' <summary>
    ''' Improve file package deployment.
    ''' </summary>
    '''=================================================================================================
    Friend Class Version3004005100Upgrader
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
                    repository.SetVersionNumber(3004005100L)
                    ' If this commit succeeds the step is complete; no further work follows the
                    ' Using block.
                    repository.CommitTransaction()

                Catch ex As Exception
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    ' Rolling back discards the version write, so the stored version is unchanged.
                    repository.RollbackTransaction()
                    ' Rethrows the same exception to the caller.
                    Throw
                End Try
            End Using
        End Sub

    End Class

End Namespace
