' Records repository version 3005004100 without any entity conversion. The version number is
' written and committed in a transaction held under an exclusive write context.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
    '''=================================================================================================
    ''' <summary>
    ''' Improve handling of EMailCredential entity.
    ''' </summary>
    '''=================================================================================================
    Friend Class Version3005004100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        '''=============================================================================================
        ''' <summary>
        ''' Upgrades. 
        ''' </summary>
        '''=============================================================================================
        Friend Shared Sub Upgrade()
            ' A fresh repository object over RuntimeContext.RepositoryPath.
            Dim repository As New AbstractRepository(RuntimeContext.RepositoryPath)

            Using repository.CreateExclusiveWriteContext()
                repository.BeginTransaction()

                Try
                    ' Set the new version number.
                    repository.SetVersionNumber(3005004100L)
                    ' Commit is the final step in Try; reaching it means the version write
                    ' succeeded.
                    repository.CommitTransaction()

                Catch ex As Exception
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    ' On failure the version write is rolled back, so the stored version stays at
                    ' its previous value, and the exception is rethrown.
                    repository.RollbackTransaction()
                    Throw
                End Try
            End Using
        End Sub

    End Class

End Namespace
