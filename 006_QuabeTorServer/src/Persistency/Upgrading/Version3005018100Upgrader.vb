' Records version 3005018100 under an exclusive write context, for stores between 3005017100 and
' 3005018099.
Imports QuabeTor.Server.Persistency.Abstraction

Namespace Persistency.Upgrading

    Class Version3005018100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        Friend Shared Sub Upgrade()

            Dim repository As AbstractRepository = Nothing

            repository = New AbstractRepository(Runtime.RuntimeContext.RepositoryPath)

            Using repository.CreateExclusiveWriteContext()
                repository.BeginTransaction()
                Try
                    ' Only the version number changes, and a rollback below restores the previous
                    ' one.
                    repository.SetVersionNumber(3005018100)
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
