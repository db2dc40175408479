' Upgrades the repository at the runtime repository path in one transaction, under an exclusive
' write context. It adds a default DeploymentConfiguration, fills null separator properties on app
' datasources, and moves field, variable and bookmark names plus the Objects and Reports child
' lists from each datasource into a new DatasourceCache entity. It also copies user, report,
' datasource, task and workspace links onto past task executions, remaps their Result codes, and
' rebuilds user and user group indices. Each changed entity is written back through the new
' model's Persist, and a SQL script from the resources runs last. Any exception is logged, the
' transaction is rolled back and the exception is rethrown.
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading
  Friend Class Version3000005100Upgrader
    Inherits VersionSpecificRepositoryUpgrader

    Friend Shared Sub Upgrade()
      Dim repository = New AbstractRepository(RuntimeContext.RepositoryPath)
      Dim oldModel = New UpgraderEntityModel(My.Resources.BaseResources.Model_Version3000004100_xml)
      Dim newModel = New UpgraderEntityModel(My.Resources.BaseResources.Model_Version3000005100_xml)

      ' The Using block disposes the write context only after the commit or the rollback has run,
      ' so the exclusive context spans the whole transaction.
      Using repository.CreateExclusiveWriteContext()
        repository.BeginTransaction()

        Try
          ' A single default configuration is persisted before any other step: inactive, protocol
          ' 0, empty host and port 14999, with Protocol and Port given as Int16 literals.
          Dim deploymentConfiguration = New AbstractRootEntity("DeploymentConfiguration")
          deploymentConfiguration.SetPropertyValue("IsActive", False)
          deploymentConfiguration.SetPropertyValue("Protocol", 0S)
          deploymentConfiguration.SetPropertyValue("Host", String.Empty)
          deploymentConfiguration.SetPropertyValue("Port", 14999S)
          newModel.Persist(deploymentConfiguration, repository)

          ' HasProperty guards entities that lack a separator property, and a Nothing value
          ' becomes an empty string. Each datasource of these three types is persisted even when
          ' neither value changed.
          For Each [type] In {"QlikSenseDesktopAppDatasource", "QlikSenseServerAppDatasource", "QlikSenseBusinessAppDatasource"}
            For Each datasource In repository.QueryEntities([type])
              If datasource.HasProperty("DynamicThousandsSeparator") AndAlso datasource.GetPropertyValue("DynamicThousandsSeparator") Is Nothing Then
                datasource.SetPropertyValue("DynamicThousandsSeparator", String.Empty)
              End If

              If datasource.HasProperty("DynamicDecimalSeparator") Then
                If datasource.GetPropertyValue("DynamicDecimalSeparator") Is Nothing Then
                  datasource.SetPropertyValue("DynamicDecimalSeparator", String.Empty)
                End If
              End If

              newModel.Persist(datasource, repository)
            Next
          Next

          ' QueryEntities runs again here, so the Qlik Sense datasources saved by the previous
          ' loop are read back with their separators already filled.
          For Each [type] In {"MicrosoftSqlServerDatabaseDatasource", "OracleDatabaseDatasource", "QlikSenseBusinessAppDatasource", "QlikSenseDesktopAppDatasource", "QlikSenseServerAppDatasource", "QlikViewLocalDocumentDatasource", "QlikViewServerDocumentDatasource"}
            For Each datasource In repository.QueryEntities([type])
              ' Each datasource gets its own cache, which points back to it through the Datasource
              ' property and takes over its name lists and its Objects and Reports child lists.
              Dim datasourceCache = New AbstractRootEntity("DatasourceCache")

              datasourceCache.SetPropertyValue("Datasource", datasource)
              datasourceCache.SetPropertyValue("FieldNames", datasource.GetPropertyValue("FieldNames"))
              datasourceCache.SetPropertyValue("VariableNames", datasource.GetPropertyValue("VariableNames"))
              datasourceCache.SetPropertyValue("BookmarkNames", datasource.GetPropertyValue("BookmarkNames"))
              datasourceCache.SetChildEntityList(datasource.GetChildEntityList("Objects"))
              datasourceCache.SetChildEntityList(datasource.GetChildEntityList("Reports"))
              newModel.Persist(datasourceCache, repository)

              ' The names and child lists are removed only after the cache holding them has been
              ' persisted. The stripped datasource is then saved through the new model.
              datasource.RemoveProperty("FieldNames")
              datasource.RemoveProperty("VariableNames")
              datasource.RemoveProperty("BookmarkNames")
              datasource.RemoveChildEntityList("Objects")
              datasource.RemoveChildEntityList("Reports")
              newModel.Persist(datasource, repository)
            Next
          Next

          '' Rebuild because of the new user name pattern rule 
          For Each pastRequestedTaskExecution In repository.QueryEntities("PastRequestedTaskExecution")
            ' Request is dereferenced without a null check. The Case Else branches below throw, so
            ' any unsupported request or specification type aborts the whole upgrade through the
            ' rollback.
            Dim request = pastRequestedTaskExecution.GetPropertyValueAs(Of AbstractRootEntity)("Request")

            Select Case request.EntityTypeName
              Case "CreateReportDocumentRequest"
                Dim reportDocumentSpecification = request.GetPropertyValueAs(Of AbstractComponentEntity)("Specification")

                Select Case reportDocumentSpecification.EntityTypeName
                  Case "CreateReportDocumentFromReportSpecification"
                    pastRequestedTaskExecution.SetPropertyValue("User", request.GetPropertyValueAs(Of AbstractRootEntity)("User"))
                    pastRequestedTaskExecution.SetPropertyValue("Report", reportDocumentSpecification.GetPropertyValueAs(Of AbstractRootEntity)("Report"))
                    ' Report is read back from the execution where the line above just set it, so
                    ' those two assignments must stay in this order.
                    pastRequestedTaskExecution.SetPropertyValue("Workspace", pastRequestedTaskExecution.GetPropertyValueAs(Of AbstractRootEntity)("Report").GetPropertyValueAs(Of AbstractRootEntity)("Workspace"))

                  Case "CreateReportDocumentFromDatasourceObjectSpecification"
                    pastRequestedTaskExecution.SetPropertyValue("User", request.GetPropertyValueAs(Of AbstractRootEntity)("User"))
                    pastRequestedTaskExecution.SetPropertyValue("Datasource", reportDocumentSpecification.GetPropertyValueAs(Of AbstractComponentEntity)("DatasourceObject").GetPropertyValueAs(Of AbstractRootEntity)("Datasource"))
                    ' Datasource is read back from the execution after the line above set it, then
                    ' its Workspace is copied onto the execution.
                    pastRequestedTaskExecution.SetPropertyValue("Workspace", pastRequestedTaskExecution.GetPropertyValueAs(Of AbstractRootEntity)("Datasource").GetPropertyValueAs(Of AbstractRootEntity)("Workspace"))

                  Case Else
                    Throw New Exception("A specification of type '" & reportDocumentSpecification.EntityTypeName & "' is not supported.")
                End Select

              Case "ExecuteTaskRequest"
                pastRequestedTaskExecution.SetPropertyValue("User", request.GetPropertyValueAs(Of AbstractRootEntity)("User"))
                pastRequestedTaskExecution.SetPropertyValue("Task", request.GetPropertyValueAs(Of AbstractRootEntity)("Task"))
                ' The workspace comes from the Task that was stored on the execution one line
                ' earlier.
                pastRequestedTaskExecution.SetPropertyValue("Workspace", pastRequestedTaskExecution.GetPropertyValueAs(Of AbstractRootEntity)("Task").GetPropertyValueAs(Of AbstractRootEntity)("Workspace"))

              Case Else
                Throw New Exception("A past requested task execution of type '" & pastRequestedTaskExecution.EntityTypeName & "' is not supported.")
            End Select

            newModel.Persist(pastRequestedTaskExecution, repository)
          Next

          '' Rebuild because of new past schedule task execution "workspace" property
          For Each [type] In {"PastScheduledTaskExecution", "PastScheduledAlertTaskExecution", "PastScheduledSubscriptionTaskExecution"}
            For Each pastScheduledTaskExecution In repository.QueryEntities([type])
              ' Each type's workspace comes from a different owner: the Task, the Alert or the
              ' Subscription of the execution.
              Select Case pastScheduledTaskExecution.EntityTypeName
                Case "PastScheduledTaskExecution"
                  pastScheduledTaskExecution.SetPropertyValue("Workspace", pastScheduledTaskExecution.GetPropertyValueAs(Of AbstractRootEntity)("Task").GetPropertyValueAs(Of AbstractRootEntity)("Workspace"))

                Case "PastScheduledAlertTaskExecution"
                  pastScheduledTaskExecution.SetPropertyValue("Workspace", pastScheduledTaskExecution.GetPropertyValueAs(Of AbstractRootEntity)("Alert").GetPropertyValueAs(Of AbstractRootEntity)("Workspace"))

                Case "PastScheduledSubscriptionTaskExecution"
                  pastScheduledTaskExecution.SetPropertyValue("Workspace", pastScheduledTaskExecution.GetPropertyValueAs(Of AbstractRootEntity)("Subscription").GetPropertyValueAs(Of AbstractRootEntity)("Workspace"))
              End Select

              newModel.Persist(pastScheduledTaskExecution, repository)
            Next
          Next

          '' Rebuild because of new past requested and past scheduled task execution result "None"
          For Each [type] In {"PastRequestedTaskExecution", "PastScheduledTaskExecution", "PastScheduledAlertTaskExecution", "PastScheduledSubscriptionTaskExecution"}
            For Each pastRequestedTaskExecution In repository.QueryEntities([type])
              ' The codes are remapped 0→1, 1→3 and 3→0, while 2 is left as it is. For example, a
              ' stored 1 becomes 3. Running this loop a second time would move that 3 on to 0, so
              ' the loop must run once only.
              Dim result = pastRequestedTaskExecution.GetPropertyValueAs(Of Int16)("Result")

              ' Executions whose Result is 2 are skipped and not persisted again. Any other value
              ' outside 0 to 3 passes the Select unchanged but is still persisted.
              If result <> 2S Then
                Select Case result
                  Case 0S
                    pastRequestedTaskExecution.SetPropertyValue("Result", 1S)

                  Case 1S
                    pastRequestedTaskExecution.SetPropertyValue("Result", 3S)

                  Case 3S
                    pastRequestedTaskExecution.SetPropertyValue("Result", 0S)
                End Select

                newModel.Persist(pastRequestedTaskExecution, repository)
              End If
            Next
          Next

          '' Rebuild indices for user because when the current user is deleted, the new user is being created first 
          For Each user In repository.QueryEntities("User")
            ' Only the indices are rebuilt here; the user entities themselves are not changed or
            ' persisted.
            newModel.RebuildIndices(user, repository)
          Next

          '' Rebuild indices for user groups to fix current user name
          For Each userGroup In repository.QueryEntities("UserGroup")
            newModel.RebuildIndices(userGroup, repository)
          Next

          ' The script runs after every entity-level change and before the version is stamped.
          repository.ExecuteSql(My.Resources.BaseResources.Sql_Version3000005100RepositoryUpgrader_01_sql)

          ' The version is stamped only after every earlier step has succeeded. An exception
          ' anywhere before this point skips both the stamp and the commit.
          repository.SetVersionNumber(3000005100)
          repository.CommitTransaction()

        Catch e As Exception
          ' After logging, the transaction is rolled back, and Throw rethrows the original
          ' exception with its stack trace for the caller.
          LogWriter.WriteWarning(e, "Error occurred. Rolling back transaction.")

          repository.RollbackTransaction()
          Throw
        End Try
      End Using
    End Sub
  End Class
End Namespace
