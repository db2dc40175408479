' Moves the repository to version 3005001100 by writing only the version number, with no entity
' conversion. The write is done in a transaction opened under an exclusive write context.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
    '''=================================================================================================
    ''' <summary>
    ''' Introduce offline actions.
    ''' </summary>
    '''=================================================================================================
    Friend Class Version3005001100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        '''=============================================================================================
        ''' <summary>
        ''' Upgrades. 
        ''' </summary>
        '''=============================================================================================
        Friend Shared Sub Upgrade()
            ' Each upgrade opens its own repository object over RuntimeContext.RepositoryPath.
            Dim repository As New AbstractRepository(RuntimeContext.RepositoryPath)

            Using repository.CreateExclusiveWriteContext()
                ' Begun inside Using so the context outlives both commit and rollback.
                repository.BeginTransaction()

                Try
                    ' Set the new version number.
                    repository.SetVersionNumber(3005001100L)
                    repository.CommitTransaction()

                Catch ex As Exception
                    ' On failure, the exception is logged as a warning, the version write is
                    ' rolled back, and the same exception is rethrown.
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    repository.RollbackTransaction()
                    Throw
                End Try
            End Using
        End Sub

    End Class

End Namespace
