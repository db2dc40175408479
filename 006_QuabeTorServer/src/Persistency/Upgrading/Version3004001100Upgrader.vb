' Stamps the repository with version 3004001100 and performs no other data change; the stamp runs
' in a transaction opened under an exclusive write context.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
    '''=================================================================================================
    ''' <summary>
    ''' Include memberships in the received Access Control Requests that are to be acknowledged.
    ''' </summary>
    '''=================================================================================================
    Friend Class Version3004001100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        '''=============================================================================================
        ''' <summary>
        ''' Upgrades. 
        ''' </summary>
        '''=============================================================================================
        Friend Shared Sub Upgrade()
            ' Each upgrader opens its own repository object over RuntimeContext.RepositoryPath
            ' rather than receiving one.
            Dim repository As New AbstractRepository(RuntimeContext.RepositoryPath)

            Using repository.CreateExclusiveWriteContext()
                repository.BeginTransaction()

                Try
                    ' Set the new version number.
                    repository.SetVersionNumber(3004001100L)
                    ' Only after this commit does the stored version read 3004001100; before it, a
                    ' failure leaves the previous version in place.
                    repository.CommitTransaction()

                Catch ex As Exception
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    repository.RollbackTransaction()
                    ' Rethrown after rollback so the failure propagates to the caller of Upgrade.
                    Throw
                End Try
            End Using
        End Sub

    End Class

End Namespace
