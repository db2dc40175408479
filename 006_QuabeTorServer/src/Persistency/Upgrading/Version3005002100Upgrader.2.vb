' Writes repository version 3005002100 and makes no other change to stored data. The version
' number is set and committed inside one transaction under an exclusive write context.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
    '''=================================================================================================
    ''' <summary>
    ''' Improve content change detection due to multiple volumes.
    ''' </summary>
    '''=================================================================================================
    Friend Class Version3005002100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        '''=============================================================================================
        ''' <summary>
        ''' Upgrades. 
        ''' </summary>
        '''=============================================================================================
        Friend Shared Sub Upgrade()
            ' A repository instance bound to RuntimeContext.RepositoryPath for this upgrade only.
            Dim repository As New AbstractRepository(RuntimeContext.RepositoryPath)

            Using repository.CreateExclusiveWriteContext()
                repository.BeginTransaction()

                Try
                    ' Set the new version number.
                    repository.SetVersionNumber(3005002100L)
                    ' After this commit the stored version is 3005002100; an exception before this
                    ' line leaves the old version.
                    repository.CommitTransaction()

                Catch ex As Exception
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    ' Rollback discards the uncommitted version number before the exception is
                    ' rethrown.
                    repository.RollbackTransaction()
                    Throw
                End Try
            End Using
        End Sub

    End Class

End Namespace
