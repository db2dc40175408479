' Moves the DefaultCulture setting from the LocalizationConfiguration entity onto the
' ServerConfiguration entity and deletes the old entity. It then rebuilds the references of every
' CreateReportDocumentRequest and records repository version 3002001100. The entity model built
' from the 3002001100 model resource drives both the persisting and the reference rebuild. All
' steps share one transaction under an exclusive write context; a failure is logged, rolled back
' and rethrown.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
	'''=================================================================================================
	''' <summary>
	''' The localization configuration is moved into the server configuration and the timestamp conversion
	''' is fixed.
	''' </summary>
	'''=================================================================================================
	Friend Class Version3002001100Upgrader
		Inherits VersionSpecificRepositoryUpgrader

		'''=============================================================================================
		''' <summary>
		''' Upgrades. 
		''' </summary>
		'''=============================================================================================
		Friend Shared Sub Upgrade()
            Dim repository As New AbstractRepository(RuntimeContext.RepositoryPath)
            Dim model1 As New UpgraderEntityModel(My.Resources.BaseResources.Model_Version3002000100_xml)
            Dim model2 As New UpgraderEntityModel(My.Resources.BaseResources.Model_Version3002001100_xml)

            Using repository.CreateExclusiveWriteContext()
				repository.BeginTransaction()

				Try
					' Takes the first LocalizationConfiguration returned; the code relies on one
					' existing.
					Dim localizationConfiguration As AbstractRootEntity = repository.QueryEntities("LocalizationConfiguration")(0)
					Dim defaultCulture As String = CStr(localizationConfiguration.GetPropertyValue("DefaultCulture"))
					Dim serverConfiguration As AbstractRootEntity = repository.QueryEntities("ServerConfiguration")(0)

					serverConfiguration.SetPropertyValue("DefaultCulture", defaultCulture)
                    ' The server configuration is persisted before the old entity is deleted, so
                    ' the culture value is stored before its source goes away.
                    model2.Persist(serverConfiguration, repository)
					repository.DeleteEntity(localizationConfiguration)

					For Each createReportDocumentRequest As AbstractRootEntity In repository.QueryEntities("CreateReportDocumentRequest")
                        ' Each request's references are rebuilt against the new model.
                        model2.RebuildReferences(createReportDocumentRequest, repository)
					Next

					' Set the new version number.
					repository.SetVersionNumber(3002001100L)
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
