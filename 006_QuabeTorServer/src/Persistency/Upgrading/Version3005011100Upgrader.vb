' Writes the version number from the class name into the repository at
' RuntimeContext.RepositoryPath. The transaction runs under an exclusive write context, and the
' version is the only thing it changes.
Namespace Persistency.Upgrading
   Friend Class Version3005011100Upgrader
      Inherits VersionSpecificRepositoryUpgrader

      Friend Shared Sub Upgrade()
         Dim lReader As Abstraction.AbstractRepository = Nothing

         lReader = New Abstraction.AbstractRepository(Runtime.RuntimeContext.RepositoryPath)

         Using lReader.CreateExclusiveWriteContext
            lReader.BeginTransaction()

            Try
               lReader.SetVersionNumber(3005011100L)
               lReader.CommitTransaction()
            Catch lEx As Exception
               ' If setting the number or committing throws, the transaction is rolled back after
               ' a warning is logged, and the same exception is rethrown.
               Version3005011100Upgrader.LogWriter.WriteWarning(lEx, "Error occurred. Rolling back transaction.")
               lReader.RollbackTransaction()
               Throw
            End Try
         End Using
      End Sub

   End Class
End Namespace
