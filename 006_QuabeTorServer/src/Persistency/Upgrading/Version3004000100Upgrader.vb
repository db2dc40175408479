' Makes no change to entity data and only records repository version 3004000100. The write runs
' inside one transaction held under an exclusive write context, and it is rolled back and rethrown
' if it fails.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
    '''=================================================================================================
    ''' <summary>
    ''' Flag principals that could not be resolved and allow comment on the received acknowledgement requests.
    ''' </summary>
    '''=================================================================================================
    Friend Class Version3004000100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        '''=============================================================================================
        ''' <summary>
        ''' Upgrades. 
        ''' </summary>
        '''=============================================================================================
        Friend Shared Sub Upgrade()
            Dim repository As New AbstractRepository(RuntimeContext.RepositoryPath)

            Using repository.CreateExclusiveWriteContext()
                ' The transaction starts inside the Using block, so the exclusive context covers
                ' begin, stamp and commit or rollback.
                repository.BeginTransaction()

                Try
                    ' Set the new version number.
                    repository.SetVersionNumber(3004000100L)
                    repository.CommitTransaction()

                Catch ex As Exception
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    ' Logging comes first, so the original exception is recorded even if the
                    ' rollback itself throws.
                    repository.RollbackTransaction()
                    ' Throw keeps the original stack trace for the caller.
                    Throw
                End Try
            End Using
        End Sub

    End Class

End Namespace
