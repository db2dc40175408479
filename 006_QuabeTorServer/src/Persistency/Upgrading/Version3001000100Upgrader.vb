Imports QuabeTor.Server.Exchange
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
  ''' <summary>
  ''' Upgrades a repository to version 3001000100. Every step runs inside one exclusive write
  ''' context and one database transaction, so the steps take effect together with the new version
  ''' number or not at all.
  ''' </summary>
  Friend Class Version3001000100Upgrader
    Inherits VersionSpecificRepositoryUpgrader

    ''' <summary>
    ''' Implements version specific upgrade.
    ''' </summary>
    Friend Shared Sub Upgrade()
      Dim lRepository As AbstractRepository = Nothing
      Dim lRepositoryEntityModel As UpgraderEntityModel = Nothing

      Dim lHasModifications As Boolean = False
      Dim lReportElements As New List(Of AbstractEntity)

      ' Open repository and model:
      lRepository = New AbstractRepository(RuntimeContext.RepositoryPath)
      ' Open repository and load model version 3.0.0.5100
      Dim lRepositoryEntityModel3000005100 As New UpgraderEntityModel(My.Resources.BaseResources.Model_Version3000005100_xml)

      ' Open repository and load model version 3.1.0.100
      lRepositoryEntityModel = New UpgraderEntityModel(My.Resources.BaseResources.Model_Version3001000100_xml)

      ' Begin exclusive write transaction:
      Using lRepository.CreateExclusiveWriteContext()

        ' Begin database transaction 
        lRepository.BeginTransaction()

        ' Enclose all operations in try/catch block for safe transaction handling
        Try

          ' 1.) Rename entity type name at repository level QlikSenseBusinessAppDatasource to QlikSenseSaasAppDatasource.
          '     NOTE: This cannot be done with the regular RenameEntityType(...) method because it would rename the entity
          '           types for all application relations. Deleting and recreating leads to errors due to session clash
          '           infrastructure approach chosen for Sqlite. Therefore, a special approach is chosen: Just rename
          '           entity type name and adjust the data exchange schema as well. As a side effect, each
          '           repository copy import will then finally map to correct entity type name.
          lRepository.ChangeTypeName("QlikSenseBusinessAppDatasource", "QlikSenseSaasAppDatasource")

          ' Companion scripts to the type rename above: the first goes to the data exchange
          ' database, the second to the repository.
          SqliteDataExchangeDatabase.ExecuteSql(My.Resources.BaseResources.Sql_Version3001000100RepositoryUpgrader_01_sql)
          lRepository.ExecuteSql(My.Resources.BaseResources.Sql_Version3001000100RepositoryUpgrader_02_sql)

          ' 2.) Move link stored in relation ScheduledTaskExecutionSpecification/_ScheduledTask of PastScheduledTaskExecution entity to the corresponding
          '     relation in the execution itself
          For Each lExecutionTypeName As String In {"PastScheduledAlertTaskExecution", "PastScheduledSubscriptionTaskExecution"}
            For Each lTaskExecution In lRepository.QueryEntities(lExecutionTypeName)

              ' The following code was actually just relevant for alert and subscription tasks, not for report generation, synchronization, and
              ' script executio tasks, because these types only provided a workspace relation, not a datasource.

              If lExecutionTypeName = "PastScheduledAlertTaskExecution" Then

                ' Point to datasource that is hosting alert
                lTaskExecution.SetPropertyValue("Datasource", lTaskExecution.GetPropertyValueAs(Of AbstractRootEntity)("Alert").GetPropertyValue("Datasource"))

              ElseIf lExecutionTypeName = "PastScheduledSubscriptionTaskExecution" Then

                ' An exception anywhere in this block reaches the Catch below and rolls back the
                ' whole upgrade.
                With lTaskExecution.GetPropertyValueAs(Of AbstractRootEntity)("Subscription")
                  ' Point to workspace hosting subscription
                  lTaskExecution.SetPropertyValue("Workspace", .GetPropertyValue("Workspace"))
                  ' Point to subscription owning user
                  lTaskExecution.SetPropertyValue("User", .GetPropertyValue("User"))
                  ' The task link is cleared because the execution now points directly at its
                  ' workspace, user and report or datasource.
                  lTaskExecution.SetPropertyValue("Task", Nothing)

                  ' For each subscription kind exactly one of Report and Datasource is set and the
                  ' other is cleared. Any other type name leaves both unchanged.
                  Select Case .EntityTypeName
                    Case "ReportSubscription"
                      ' Point to report object that is subject to the subscription
                      lTaskExecution.SetPropertyValue("Report", .GetPropertyValueAs(Of AbstractEntity)("Specification").GetPropertyValue("Report"))
                      lTaskExecution.SetPropertyValue("Datasource", Nothing)

                    Case "DatasourceObjectSubscription"
                      ' Point to datasource object that is subject to the subscription
                      lTaskExecution.SetPropertyValue("Datasource", .GetPropertyValueAs(Of AbstractEntity)("Specification").GetPropertyValueAs(Of AbstractEntity)("DatasourceObject").GetPropertyValue("Datasource"))
                      lTaskExecution.SetPropertyValue("Report", Nothing)

                  End Select ' Task type

                End With ' Subscription object

              End If


              ' Saved through the target model, not the one the data was written with.
              lRepositoryEntityModel.Persist(lTaskExecution, lRepository)

            Next ' Task execution
          Next ' Execution type name

          ' 4.) Rebuild index and reference links of PastxyzTaskExecution
          For Each lExecutionTypeName As String In {"PastRequestedTaskExecution", "PastScheduledTaskExecution", "PastScheduledAlertTaskExecution", "PastScheduledSubscriptionTaskExecution"}
            ' Covers all four past execution types, including the two left unchanged above, so
            ' index and reference data match the new model for each.
            For Each lTaskExecution In lRepository.QueryEntities(lExecutionTypeName)
              '
              ' Rebuild entity indices
              lRepositoryEntityModel.RebuildIndices(lTaskExecution, lRepository)
              '
              ' Rebuild data object references
              lRepositoryEntityModel.RebuildReferences(lTaskExecution, lRepository)
            Next
          Next
          ' 5.) Add Workspace reference to DatasourceCache to be able to remove cached reports when workspace gets deleted
          For Each lDatasourceCache In lRepository.QueryEntities("DatasourceCache")
            ' Set workspace
            lDatasourceCache.SetPropertyValue("Workspace", lDatasourceCache.GetPropertyValueAs(Of AbstractRootEntity)("Datasource").GetPropertyValue("Workspace"))

            ' Each cache is saved unconditionally, because every one gains the Workspace link.
            lRepositoryEntityModel.Persist(lDatasourceCache, lRepository)
          Next


          ' 6.) Upgrade Repeater report elements
          For Each lReportTypeName As String In {"HtmlReport", "MicrosoftExcelReport", "MicrosoftWordReport", "MicrosoftPowerPointReport"}
            For Each lReport In lRepository.QueryEntities(lReportTypeName)

              ' The flag and the element list are shared across reports, so both are reset here.
              ' Otherwise a report would be saved, or reprocessed, because of an earlier one.
              lHasModifications = False
              lReportElements.Clear()

              For Each lReportElement In lReport.GetChildEntityList("Elements").Entities

                ' Add to list of elements belonging to page
                lReportElements.Add(lReportElement)

              Next

              ' Elements inside element groups are gathered too, so repeaters placed in groups are
              ' also upgraded.
              For Each lElementGroup In lReport.GetChildEntityList("ElementGroups").Entities

                For Each lReportElement In lElementGroup.GetChildEntityList("Elements").Entities

                  ' Add to list of elements belonging to page
                  lReportElements.Add(lReportElement)
                Next
              Next

              For Each lReportElement In lReportElements

                ' Only repeater elements change. Each level's ValueName is copied from the
                ' FieldName of its linked datasource field.
                If lReportElement.EntityTypeName = "RepeaterReportElement" Then

                  For Each lReportElementLevel In lReportElement.GetChildEntityList("Levels").Entities

                    lHasModifications = True
                    lReportElementLevel.SetPropertyValue("ValueName", lReportElementLevel.GetPropertyValueAs(Of AbstractEntity)("DatasourceField").GetPropertyValue("FieldName"))

                  Next

                End If

              Next

              ' Just save if modifications have been made
              If lHasModifications Then
                ' Reports without any repeater level are not rewritten.
                lRepositoryEntityModel.Persist(lReport, lRepository)
              End If

            Next
          Next


          ' Set repository version number to latest version number:
          lRepository.SetVersionNumber(3001000100)

          ' Commit database transaction
          lRepository.CommitTransaction()

        Catch ex As Exception

          ' Logged before the rollback, so the cause is recorded even if the rollback itself
          ' fails.
          LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")

          ' Undo database transaction:
          lRepository.RollbackTransaction()

          ' Rethrown with its original stack trace, so the caller sees that the version number was
          ' not advanced.
          Throw
        End Try

      End Using
    End Sub

  End Class
End Namespace
