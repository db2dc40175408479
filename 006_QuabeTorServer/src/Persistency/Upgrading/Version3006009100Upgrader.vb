' Sets version 3006009100, the last step in RepositoryUpgrader's chain; after it commits, the
' loop's next pass exits.
Imports QuabeTor.Server.Persistency.Abstraction

Namespace Persistency.Upgrading

    Class Version3006009100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        Friend Shared Sub Upgrade()

            Dim repository As AbstractRepository = Nothing

            repository = New AbstractRepository(Runtime.RuntimeContext.RepositoryPath)

            Using repository.CreateExclusiveWriteContext()
                repository.BeginTransaction()
                Try
                    repository.SetVersionNumber(3006009100)
                    repository.CommitTransaction()
                Catch ex As Exception
                    ' On failure the store stays below 3006009100, and RepositoryUpgrader skips
                    ' optimizing because the rethrow leaves its Try.
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    repository.RollbackTransaction()
                    Throw
                End Try
            End Using

        End Sub

    End Class

End Namespace
