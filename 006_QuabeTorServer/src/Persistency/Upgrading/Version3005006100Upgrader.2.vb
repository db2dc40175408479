' Writes version 3005006100 under an exclusive context. It runs when the stored number lies
' between 3005005100 and 3005006099.
Imports QuabeTor.Server.Persistency.Abstraction

Namespace Persistency.Upgrading

    Class Version3005006100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        Friend Shared Sub Upgrade()

            Dim repository As AbstractRepository = Nothing

            repository = New AbstractRepository(Runtime.RuntimeContext.RepositoryPath)

            Using repository.CreateExclusiveWriteContext()
                repository.BeginTransaction()
                Try
                    ' After commit, the next loop pass reads 3005006100 and selects the 3005007100
                    ' step.
                    repository.SetVersionNumber(3005006100)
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
