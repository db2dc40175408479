' Records repository version 3004002100 without touching any entity. The version write is wrapped
' in a transaction under an exclusive write context and undone by rollback on error.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
    '''=================================================================================================
    ''' <summary>
    ''' Support the indication of when configuration and task entities change. Extend task properties by
    ''' version and stage properties.
    ''' </summary>
    '''=================================================================================================
    Friend Class Version3004002100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        '''=============================================================================================
        ''' <summary>
        ''' Upgrades. 
        ''' </summary>
        '''=============================================================================================
        Friend Shared Sub Upgrade()
            Dim repository As New AbstractRepository(RuntimeContext.RepositoryPath)

            ' Using releases the exclusive write context on every exit path, including the rethrow
            ' below.
            Using repository.CreateExclusiveWriteContext()
                repository.BeginTransaction()

                Try
                    ' Set the new version number.
                    repository.SetVersionNumber(3004002100L)
                    ' Commit is the last step inside Try, so any earlier exception skips it and
                    ' reaches the rollback.
                    repository.CommitTransaction()

                Catch ex As Exception
                    ' The warning carries the exception itself, not just the message.
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    repository.RollbackTransaction()
                    Throw
                End Try
            End Using
        End Sub

    End Class

End Namespace
