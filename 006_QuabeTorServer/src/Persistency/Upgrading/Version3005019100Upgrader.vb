' Moves the store from 3005018100 to 3005019100 in one transaction that rolls back and rethrows on
' failure, with no change besides the version number.
Imports QuabeTor.Server.Persistency.Abstraction

Namespace Persistency.Upgrading

    Class Version3005019100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        Friend Shared Sub Upgrade()

            Dim repository As AbstractRepository = Nothing

            repository = New AbstractRepository(Runtime.RuntimeContext.RepositoryPath)

            Using repository.CreateExclusiveWriteContext()
                repository.BeginTransaction()
                Try
                    repository.SetVersionNumber(3005019100)
                    repository.CommitTransaction()
                Catch ex As Exception
                    ' The warning is logged before rollback; RepositoryUpgrader then logs the
                    ' rethrown exception once more.
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    repository.RollbackTransaction()
                    Throw
                End Try
            End Using

        End Sub

    End Class

End Namespace
