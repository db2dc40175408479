' Sets version 3006007100 and runs a bundled SQL script in the same transaction.
' RepositoryUpgrader picks it for stored numbers from 3006005100 up to 3006007099.
Imports QuabeTor.Server.Persistency.Abstraction

Namespace Persistency.Upgrading

    Class Version3006007100Upgrader
        Inherits VersionSpecificRepositoryUpgrader

        Friend Shared Sub Upgrade()

            Dim repository As AbstractRepository = Nothing

            repository = New AbstractRepository(Runtime.RuntimeContext.RepositoryPath)

            Using repository.CreateExclusiveWriteContext()
                repository.BeginTransaction()
                Try
                    repository.SetVersionNumber(3006007100)
                    ' The script's changes and the new number commit or roll back together, so a
                    ' failing script leaves the old version and this step runs again on the next
                    ' upgrade run.
                    repository.ExecuteSql(My.Resources.BaseResources.Sql_Version3006007100RepositoryUpgrader_01_sql)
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
