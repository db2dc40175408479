' Sets the repository version to 3005003100 and nothing more; no entities are queried or
' rewritten. The change is made in one transaction held under an exclusive write context.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
    '''=================================================================================================
    ''' <summary>
    ''' Support recording of user origin for site actions.
    ''' </summary>
    '''=================================================================================================
    Friend Class Version3005003100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        '''=============================================================================================
        ''' <summary>
        ''' Upgrades. 
        ''' </summary>
        '''=============================================================================================
        Friend Shared Sub Upgrade()
            Dim repository As New AbstractRepository(RuntimeContext.RepositoryPath)

            Using repository.CreateExclusiveWriteContext()
                ' The transaction is started only after the exclusive write context is obtained.
                repository.BeginTransaction()

                Try
                    ' Set the new version number.
                    repository.SetVersionNumber(3005003100L)
                    repository.CommitTransaction()

                Catch ex As Exception
                    ' The warning is written before rollback, so the original exception is logged
                    ' even if rolling back fails.
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    repository.RollbackTransaction()
                    ' Rethrowing hands the same exception to the caller of Upgrade.
                    Throw
                End Try
            End Using
        End Sub

    End Class

End Namespace
