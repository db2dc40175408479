' Writes version 3005013100; RepositoryUpgrader runs it for stores from 3005012100 to 3005013099.
Imports QuabeTor.Server.Persistency.Abstraction

Namespace Persistency.Upgrading

    Class Version3005013100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        Friend Shared Sub Upgrade()

            Dim repository As AbstractRepository = Nothing

            repository = New AbstractRepository(Runtime.RuntimeContext.RepositoryPath)

            Using repository.CreateExclusiveWriteContext()
                repository.BeginTransaction()
                Try
                    repository.SetVersionNumber(3005013100)
                    repository.CommitTransaction()
                Catch ex As Exception
                    ' Warns and rolls back so nothing from this step is committed; the rethrow
                    ' then ends the whole upgrade.
                    LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")
                    repository.RollbackTransaction()
                    Throw
                End Try
            End Using

        End Sub

    End Class

End Namespace
