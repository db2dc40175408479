' Records repository version 3004006100 and nothing else; the stored entities are left as they
' are. The version write runs inside a single transaction held under an exclusive write context.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
    '''=================================================================================================
    ''' <summary>
    ''' Reduce password reference to simple password entity in emailed report.
    ''' </summary>
    '''=================================================================================================
    Friend Class Version3004006100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        '''=============================================================================================
        ''' <summary>
        ''' Upgrades. 
        ''' </summary>
        '''=============================================================================================
        Friend Shared Sub Upgrade()
            Dim repository As New AbstractRepository(RuntimeContext.RepositoryPath)

            Using repository.CreateExclusiveWriteContext()
                ' The transaction is begun inside the Using block, so it runs entirely while the
                ' exclusive write context is held.
                repository.BeginTransaction()

                Try
                    ' Set the new version number.
                    repository.SetVersionNumber(3004006100L)
                    repository.CommitTransaction()

                Catch ex As Exception
                    ' The exception is logged as a warning, the transaction is rolled back and the
                    ' same exception is rethrown.
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    repository.RollbackTransaction()
                    Throw
                End Try
            End Using
        End Sub

    End Class

End Namespace
