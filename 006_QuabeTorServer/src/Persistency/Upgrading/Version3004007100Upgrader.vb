' Advances the repository to version 3004007100 without altering entity data. The version number
' is set within one transaction opened under an exclusive write context.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
    '''=================================================================================================
    ''' <summary>
    ''' Check if secured report client host display can be identified.
    ''' </summary>
    '''=================================================================================================
    Friend Class Version3004007100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        '''=============================================================================================
        ''' <summary>
        ''' Upgrades. 
        ''' </summary>
        '''=============================================================================================
        Friend Shared Sub Upgrade()
            ' A repository object over RuntimeContext.RepositoryPath, scoped to this upgrade.
            Dim repository As New AbstractRepository(RuntimeContext.RepositoryPath)

            Using repository.CreateExclusiveWriteContext()
                ' The transaction begins only once the exclusive context is held.
                repository.BeginTransaction()

                Try
                    ' Set the new version number.
                    repository.SetVersionNumber(3004007100L)
                    ' Commit makes the new version number permanent; any earlier failure skips it.
                    repository.CommitTransaction()

                Catch ex As Exception
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    repository.RollbackTransaction()
                    ' A bare Throw preserves the original exception and stack trace after the
                    ' rollback.
                    Throw
                End Try
            End Using
        End Sub

    End Class

End Namespace
