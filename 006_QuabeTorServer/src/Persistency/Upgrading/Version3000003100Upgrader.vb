' Converts the password stored on each ContentReference that a Task references from an encrypted
' string into an Expression entity, then records repository version 3000003100. Tasks are walked
' one by one, and only those with at least one ContentReference are persisted again. The whole
' pass runs under one exclusive write context and one transaction. Either every task is converted
' and the version advances, or everything is rolled back and the exception reaches the caller.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Compilers
Imports QuabeTor.Server.Cryptography
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
	'''=================================================================================================
	''' <summary>
	''' Convert PasswordReference entities to expression-like structure for
	''' scripted password support.
	''' </summary>
	'''=================================================================================================
	Friend Class Version3000003100Upgrader
		Inherits VersionSpecificRepositoryUpgrader

		'''=============================================================================================
		''' <summary>
		''' Upgrades. 
		''' </summary>
		'''=============================================================================================
		Friend Shared Sub Upgrade()
			Dim changed As Boolean = False
            Dim pwd As String = String.Empty
			Dim exprEntity As AbstractComponentEntity = Nothing
			Dim exprPortionEntity As AbstractComponentEntity = Nothing
			Dim repository As New AbstractRepository(RuntimeContext.RepositoryPath)

			Using repository.CreateExclusiveWriteContext()
				repository.BeginTransaction()

				Try
					For Each task As AbstractRootEntity In repository.QueryEntities("Task")
						' Reset for each task so the flag reflects only that task's own
						' references.
						changed = False

						For Each reference As AbstractEntityReference In task.GetReferences
							If reference.ReferencedEntity.EntityTypeName = "ContentReference" Then
								If reference.ReferencedEntity.GetPropertyValueAs(Of Boolean)("HasPassword") Then
									' The old value is ciphertext; it is decrypted so the new
									' expression can carry the password text itself.
									pwd = CryptographySupporter.DecryptText(reference.ReferencedEntity.GetPropertyValueAs(Of String)("Password"))
									exprEntity = New AbstractComponentEntity("Expression")
									exprEntity.SetChildEntityList(New ChildAbstractEntityList("Portions", False))
									exprPortionEntity = New AbstractComponentEntity("VbNetCodeExpressionPortion")
									' The password becomes a VB.NET literal in the expression's
									' single code portion.
									exprPortionEntity.SetPropertyValue("Code", VbNetCompiler.GetLiteral(pwd))
									exprEntity.GetChildEntityList("Portions").Entities.Add(exprPortionEntity)
									reference.ReferencedEntity.SetPropertyValue("Password", exprEntity)
								Else
									' References without a password get Nothing, so no old string
									' value survives on them.
									reference.ReferencedEntity.SetPropertyValue("Password", Nothing)
								End If

								' Set for every ContentReference, whether it had a password or
								' not.
								changed = True
							End If
						Next

						If changed Then
							repository.PersistEntity(task)
						End If
					Next

					' Set the new version number.
					repository.SetVersionNumber(3000003100L)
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
