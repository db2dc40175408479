' Only updates the stored repository version to 3004004100; no entity is read or written. The
' update runs inside a transaction opened under an exclusive write context.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
    '''=================================================================================================
    ''' <summary>
    ''' Introduce user and group level policies.
    ''' </summary>
    '''=================================================================================================
    Friend Class Version3004004100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        '''=============================================================================================
        ''' <summary>
        ''' Upgrades. 
        ''' </summary>
        '''=============================================================================================
        Friend Shared Sub Upgrade()
            ' A new repository instance bound to RuntimeContext.RepositoryPath, used only inside
            ' this method.
            Dim repository As New AbstractRepository(RuntimeContext.RepositoryPath)

            Using repository.CreateExclusiveWriteContext()
                ' BeginTransaction precedes SetVersionNumber so the version change is covered by
                ' commit or rollback.
                repository.BeginTransaction()

                Try
                    ' Set the new version number.
                    repository.SetVersionNumber(3004004100L)
                    repository.CommitTransaction()

                Catch ex As Exception
                    ' On any exception the transaction is rolled back, leaving the previous
                    ' version number, and the exception is rethrown.
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    repository.RollbackTransaction()
                    Throw
                End Try
            End Using
        End Sub

    End Class

End Namespace
