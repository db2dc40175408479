' Brings a repository up to the current version by reading its stored version number again and
' again and applying the next upgrade step. Each step changes stored data if needed and then
' records its own target version, which is what moves the loop forward. The last step rewrites the
' passwords of content references inside tasks as expression entities. It works on the untyped
' abstract entity form and persists each converted task.
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.EntityModel
Imports QuabeTor.Server.Cryptography
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Persistency.PersistencyResultType
Imports QuabeTor.Server.Persistency.EntityQueryOperations

Namespace Persistency.Entities
Friend Class RepositoryUpgrader
   Private Shared ReadOnly Property LogWriter As New RawLogWriter("RepositoryUpgrader")

   Friend Shared Sub Upgrade(pRepository As Repository)
      Dim currentVersion As Long = Long.MinValue

      Try
         ' The branches are checked in ascending order. A repository at 3000001500 is not below
         ' 3000001100 but is below 3000002100, so it runs the second step and then the third on
         ' the next pass. A step that did not record a higher version would make this loop repeat
         ' forever.
         Do
            currentVersion = pRepository.GetVersionNumber()

            If currentVersion < 3000001100L Then
               LogWriter.WriteInformation("Upgrading from version '" & currentVersion.ToString() & "' to version '3000001100'.")
               UpgradeToVersion3000001100(pRepository)
            ElseIf currentVersion < 3000002100L Then
               LogWriter.WriteInformation("Upgrading from version '" & currentVersion.ToString() & "' to version '3000002100'.")
               UpgradeToVersion3000002100(pRepository)
            ElseIf currentVersion < 3000003100L Then
               LogWriter.WriteInformation("Upgrading from version '" & currentVersion.ToString() & "' to version '3000003100'.")
               UpgradeToVersion3000003100(pRepository)
            Else
               Exit Do
            End If
         Loop
      Catch ex As Exception
         LogWriter.WriteException(ex)
         Throw
      End Try
   End Sub

   Private Shared Sub UpgradeToVersion3000001100(pRepository As Repository)
      pRepository.SetVersionNumber(3000001100L)
   End Sub

   Private Shared Sub UpgradeToVersion3000002100(pRepository As Repository)
      pRepository.SetVersionNumber(3000002100L)
   End Sub

   Private Shared Sub UpgradeToVersion3000003100(pRepository As Repository)
      Dim decryptedPassword As String = String.Empty
      Dim componentFound As Boolean = False

      For Each taskEntity In pRepository.ReadAbstractEntities("Task")
         componentFound = False

         ' The related list holds the task's own nested objects, so a property changed here
         ' changes the graph that ToEntity converts below.
         For Each relatedAbstractEntity In taskEntity.GetRelatedAbstractEntitiesAndSelf()
            If relatedAbstractEntity.TypeName = NameOf(ContentReference) Then
               If relatedAbstractEntity.GetPropertyValueAs(Of Boolean)(NameOf(ContentReference.HasPassword)) Then
                  decryptedPassword = CryptographySupporter.DecryptText(relatedAbstractEntity.GetPropertyValueAs(Of String)(NameOf(ContentReference.Password)))
                  relatedAbstractEntity.GetProperty(NameOf(ContentReference.Password)).Value = AbstractEntity.FromEntity(Expression.FromConstant(decryptedPassword))
               Else
                  relatedAbstractEntity.GetProperty(NameOf(ContentReference.Password)).Value = Nothing
               End If

               componentFound = True
            End If
         Next

         If componentFound Then
            If Not pRepository.PersistUpgradedEntity(taskEntity.ToEntity()).Success Then
               Throw New Exception("The entity with ID '" & taskEntity.TypeName & "' with ID '" & taskEntity.Id.ToString() & "' could not be persisted.")
            End If
         End If
      Next

      ' Set only after every task is persisted, so an exception above leaves the version unchanged
      ' and this step runs again next time.
      pRepository.SetVersionNumber(3000003100L)
   End Sub
End Class
End Namespace
