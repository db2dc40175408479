' Sets version 3005016100 for stores from 3005015100 up to 3005016099.
Imports QuabeTor.Server.Persistency.Abstraction

Namespace Persistency.Upgrading

    Class Version3005016100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        Friend Shared Sub Upgrade()

            Dim repository As AbstractRepository = Nothing

            repository = New AbstractRepository(Runtime.RuntimeContext.RepositoryPath)

            Using repository.CreateExclusiveWriteContext()
                repository.BeginTransaction()
                Try
                    repository.SetVersionNumber(3005016100)
                    repository.CommitTransaction()
                Catch ex As Exception
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    repository.RollbackTransaction()
                    ' Rethrow after rollback means the stored number stays in the 3005015100
                    ' range, so the next upgrade run retries this step.
                    Throw
                End Try
            End Using

        End Sub

    End Class

End Namespace
