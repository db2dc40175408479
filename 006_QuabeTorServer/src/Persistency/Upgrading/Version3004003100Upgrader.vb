Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
    '''=================================================================================================
    ''' <summary>
    ''' Allow display names in the roles to user mapping. Improve the actions string format. Use single
    ''' task truncation strategy. Allow direct port specification and advanced vendor-specific SMTP options.
    ''' </summary>
    '''=================================================================================================
    Friend Class Version3004003100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        '''=============================================================================================
        ''' <summary>
        ''' Upgrades. 
        ''' </summary>
        '''=============================================================================================
        Friend Shared Sub Upgrade()
            ' Despite the range of changes in the summary, this step only writes the new schema
            ' version; no entities are rewritten here.
            Dim repository As New AbstractRepository(RuntimeContext.RepositoryPath)

            ' The exclusive context blocks other writers until commit or rollback.
            Using repository.CreateExclusiveWriteContext()
                repository.BeginTransaction()

                Try
                    ' Set the new version number.
                    repository.SetVersionNumber(3004003100L)
                    ' Committing the version number completes the step.
                    repository.CommitTransaction()

                Catch ex As Exception
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    ' The earlier version remains after rollback, and the rethrow lets the caller
                    ' see the failure.
                    repository.RollbackTransaction()
                    Throw
                End Try
            End Using
        End Sub

    End Class

End Namespace
