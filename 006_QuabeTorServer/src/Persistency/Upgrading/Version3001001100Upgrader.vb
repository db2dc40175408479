Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
  ''' <summary>
  ''' Upgrades to 3001001100 by moving two library report document expiration settings to their new
  ''' default names.
  ''' </summary>
  Friend Class Version3001001100Upgrader
    Inherits VersionSpecificRepositoryUpgrader

    ''' <summary>
    ''' Implements version specific upgrade.
    ''' </summary>
    Friend Shared Sub Upgrade()
      Dim lRepository As AbstractRepository = Nothing
      Dim lRepositoryEntityModel As UpgraderEntityModel = Nothing

      Dim lServerConfiguration As AbstractRootEntity = Nothing

      ' Open repository and model:
      lRepository = New AbstractRepository(RuntimeContext.RepositoryPath)

      ' Open repository and load model version 3.1.0.100
      Dim lRepositoryEntityModel3001000100 = New UpgraderEntityModel(My.Resources.BaseResources.Model_Version3001000100_xml)
      ' Open repository and load model version 3.1.1.100
      lRepositoryEntityModel = New UpgraderEntityModel(My.Resources.BaseResources.Model_Version3001001100_xml)

      ' Begin exclusive write transaction:
      Using lRepository.CreateExclusiveWriteContext()

        ' Begin database transaction 
        lRepository.BeginTransaction()

        ' Enclose all operations in try/catch block for safe transaction handling
        Try

          ' Expects at least one ServerConfiguration entity. Only the first one is changed.
          lServerConfiguration = lRepository.QueryEntities("ServerConfiguration")(0)
          ' 1. Update template/report document life time configuration
          lServerConfiguration.SetPropertyValue("ActivateDefaultTimeBasedLibraryReportDocumentExpiration", lServerConfiguration.GetPropertyValueAs(Of Boolean)("ActivateTimeBasedDatasourceObjectLibraryReportDocumentExpiration"))
          ' Each old value is read before its property is removed. Reversing the order would lose
          ' the setting.
          lServerConfiguration.RemoveProperty("ActivateTimeBasedDatasourceObjectLibraryReportDocumentExpiration")
          lServerConfiguration.SetPropertyValue("DefaultMaximumLibraryReportDocumentAge", lServerConfiguration.GetPropertyValueAs(Of TimeSpan)("MaximumDatasourceObjectLibraryReportDocumentAge"))
          lServerConfiguration.RemoveProperty("MaximumDatasourceObjectLibraryReportDocumentAge")

          ' Persist updated server configuration settings
          lRepositoryEntityModel.Persist(lServerConfiguration, lRepository)

          ' Set repository version number to latest version number:
          lRepository.SetVersionNumber(3001001100)

          ' Commit database transaction
          lRepository.CommitTransaction()

        Catch ex As Exception

          ' The upgrade fails as a whole: nothing is kept and the version number stays unchanged.
          LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")

          ' Undo database transaction:
          lRepository.RollbackTransaction()

          Throw
        End Try

      End Using
    End Sub

  End Class
End Namespace
