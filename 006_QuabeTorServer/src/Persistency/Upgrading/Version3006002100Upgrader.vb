' Moves the stored version from 3006001100 to 3006002100 in a single committed transaction.
Imports QuabeTor.Server.Persistency.Abstraction

Namespace Persistency.Upgrading

    Class Version3006002100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        Friend Shared Sub Upgrade()

            Dim repository As AbstractRepository = Nothing

            repository = New AbstractRepository(Runtime.RuntimeContext.RepositoryPath)

            ' Using disposes the context even when the Catch rethrows, after the rollback has run.
            Using repository.CreateExclusiveWriteContext()
                repository.BeginTransaction()
                Try
                    repository.SetVersionNumber(3006002100)
                    repository.CommitTransaction()
                Catch ex As Exception
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    repository.RollbackTransaction()
                    Throw
                End Try
            End Using

        End Sub

    End Class

End Namespace
