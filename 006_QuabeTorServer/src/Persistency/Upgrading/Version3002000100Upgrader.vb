Imports Aspose.Cells
Imports Aspose.Words

Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Runtime

Namespace Persistency.Upgrading

  ''' <summary>
  ''' Holds no state of its own; Upgrade is the entry point and CollectActions is only its helper
  ''' for walking nested task actions.
  ''' </summary>
  Friend Class Version3002000100Upgrader
    Inherits VersionSpecificRepositoryUpgrader

    ''' <summary>
    ''' Implements version specific upgrade.
    ''' </summary>
    Friend Shared Sub Upgrade()
      Dim lRepository As AbstractRepository = Nothing
      Dim lRepositoryEntityModel3001001100 As UpgraderEntityModel
      Dim lRepositoryEntityModel As UpgraderEntityModel = Nothing

      Dim lServerConfiguration As AbstractRootEntity = Nothing
      Dim lInstanceConfiguration As AbstractRootEntity
      Dim lDatasourceConnectionConfiguration As AbstractComponentEntity
      ' lChanges and lVarChanges are reset for each outer entity, so only entities where a step
      ' actually applied get persisted again.
      Dim lChanges As Boolean
      Dim lVarChanges As Boolean
      Dim lExpression As AbstractComponentEntity
      Dim lCodeExpressionPortion As AbstractComponentEntity
      Dim lPortions As ChildAbstractEntityList
      Dim lReportsToPersist As New List(Of AbstractComponentEntity)

      ' Open repository and model:
      lRepository = New AbstractRepository(RuntimeContext.RepositoryPath)

      ' Open repository and load model version 3.1.1.100
      lRepositoryEntityModel3001001100 = New UpgraderEntityModel(My.Resources.BaseResources.Model_Version3001001100_xml)
      ' Open repository and load model version 3.2.0.100
      lRepositoryEntityModel = New UpgraderEntityModel(My.Resources.BaseResources.Model_Version3002000100_xml)


      ' Begin exclusive write transaction:
      Using lRepository.CreateExclusiveWriteContext()

        ' Begin database transaction 
        lRepository.BeginTransaction()

        ' Enclose all operations in try/catch block for safe transaction handling
        Try

          ' A new InstanceConfiguration root is always created, with Edition stored as the byte
          ' value of the OnPremise enum member.
          lInstanceConfiguration = New AbstractRootEntity("InstanceConfiguration")
          lInstanceConfiguration.SetPropertyValue("Edition", Convert.ToByte(Data.Edition.OnPremise))

          lRepositoryEntityModel.Persist(lInstanceConfiguration, lRepository)

          ' Only the first ServerConfiguration is used; if none exists, indexing throws and the
          ' whole upgrade rolls back.
          lServerConfiguration = lRepository.QueryEntities("ServerConfiguration")(0)


          ' The first endpoint whose ServiceTypeName is ManagementService supplies
          ' DefaultUrlFolder and the loop stops there; if none matches, DefaultUrlFolder is left
          ' unset.
          For Each lEntity In lServerConfiguration.GetChildEntityList("ServiceEndpoints").Entities

            If lEntity.GetPropertyValueAs(Of String)("ServiceTypeName") = "ManagementService" Then
              lServerConfiguration.SetPropertyValue("DefaultUrlFolder", lEntity.GetPropertyValueAs(Of String)("UrlFolder"))
              Exit For
            End If

          Next

          ' The configuration is persisted directly through the repository first, and then once
          ' more through the new model.
          lRepository.PersistEntity(lServerConfiguration)

          ' Persist updated server configuration settings
          lRepositoryEntityModel.Persist(lServerConfiguration, lRepository)

          ' 1. Implement new Microsoft SQL server host name syntax
          For Each lSqlServerDbDatasource In lRepository.QueryEntities("MicrosoftSqlServerDatabaseDatasource")

            ' The six connection settings are copied into a new nested ConnectionConfiguration
            ' component; Credentials is read untyped, so whatever object it holds is carried over
            ' unchanged.
            lDatasourceConnectionConfiguration = New AbstractComponentEntity("MicrosoftSqlServerDatabaseConnectionConfiguration")
            lDatasourceConnectionConfiguration.SetPropertyValue("Host", lSqlServerDbDatasource.GetPropertyValueAs(Of String)("Host"))
            lDatasourceConnectionConfiguration.SetPropertyValue("UseCustomPort", lSqlServerDbDatasource.GetPropertyValueAs(Of Boolean)("UseCustomPort"))
            lDatasourceConnectionConfiguration.SetPropertyValue("Port", lSqlServerDbDatasource.GetPropertyValueAs(Of Short)("Port"))
            lDatasourceConnectionConfiguration.SetPropertyValue("UseCredentials", lSqlServerDbDatasource.GetPropertyValueAs(Of Boolean)("UseCredentials"))
            lDatasourceConnectionConfiguration.SetPropertyValue("Credentials", lSqlServerDbDatasource.GetPropertyValue("Credentials"))
            lDatasourceConnectionConfiguration.SetPropertyValue("Database", lSqlServerDbDatasource.GetPropertyValueAs(Of String)("Database"))

            ' Removal must come after the copies above, because reading a property that has
            ' already been removed would fail.
            lSqlServerDbDatasource.RemoveProperty("Host")
            lSqlServerDbDatasource.RemoveProperty("UseCustomPort")
            lSqlServerDbDatasource.RemoveProperty("Port")
            lSqlServerDbDatasource.RemoveProperty("UseCredentials")
            lSqlServerDbDatasource.RemoveProperty("Credentials")
            lSqlServerDbDatasource.RemoveProperty("Database")

            lSqlServerDbDatasource.SetPropertyValue("ConnectionConfiguration", lDatasourceConnectionConfiguration)

            lRepositoryEntityModel.Persist(lSqlServerDbDatasource, lRepository)

          Next


          ' 3. Dataset change: Replace now single custom filter
          For Each lRequest In lRepository.QueryEntities("CreateReportDocumentRequest")

            ' The CustomFilters list becomes a single property: an empty list gives Nothing,
            ' otherwise the first entity is kept, so a list of three filters keeps the first and
            ' drops the other two.
            With lRequest.GetChildEntityList("CustomFilters")

              If .Entities.Count = 0 Then
                lRequest.SetPropertyValue("CustomFilters", Nothing)
              Else
                lRequest.SetPropertyValue("CustomFilters", .Entities(0))
              End If

            End With

            ' The list is removed only after its value has been captured into the single property.
            lRequest.RemoveChildEntityList("CustomFilters")

            ' Unlike CustomFilters, CustomVariableValues may be absent, so it is collapsed the
            ' same way only when the list exists.
            If lRequest.HasChildEntityList("CustomVariableValues") Then
              With lRequest.GetChildEntityList("CustomVariableValues")

                If .Entities.Count = 0 Then
                  lRequest.SetPropertyValue("CustomVariableValues", Nothing)
                Else
                  lRequest.SetPropertyValue("CustomVariableValues", .Entities(0))
                End If

              End With

              lRequest.RemoveChildEntityList("CustomVariableValues")
            End If

            ' Persist updated request object
            lRepositoryEntityModel.Persist(lRequest, lRepository)

          Next


          ' 4. Change author of template
          For Each lWord In lRepository.QueryEntities("MicrosoftWordReport")

            ' Reset for each report, so a Word report is persisted only if at least one of its
            ' templates was rewritten.
            lVarChanges = False

            For Each lTemplate In lWord.GetChildEntityList("Templates").Entities

              ' The template bytes are opened with Aspose.Words; if the author matches the fixed
              ' string, it is blanked and the document is saved back as Docx, replacing Content.
              Using lDocumentStream As New System.IO.MemoryStream(lTemplate.GetPropertyValueAs(Of Byte())("Content"))
                Dim lDocument = New Document(lDocumentStream)

                If lDocument.BuiltInDocumentProperties.Author = "template.author@vendor.example" Then

                  lDocument.BuiltInDocumentProperties.Author = String.Empty

                  Using lOutStream As New System.IO.MemoryStream
                    lDocument.Save(lOutStream, Aspose.Words.SaveFormat.Docx)

                    lTemplate.SetPropertyValue("Content", lOutStream.ToArray)

                  End Using

                  lVarChanges = True
                End If
              End Using

            Next

            ' Persist updated template object
            If lVarChanges Then lRepositoryEntityModel.Persist(lWord, lRepository)

          Next


          ' 4. Change author of template
          For Each lExcel In lRepository.QueryEntities("MicrosoftExcelReport")

            ' Reset for each Excel report, as for the Word reports above.
            lVarChanges = False

            For Each lTemplate In lExcel.GetChildEntityList("Templates").Entities

              Using lDocumentStream As New System.IO.MemoryStream(lTemplate.GetPropertyValueAs(Of Byte())("Content"))
                ' Only Xlsx and Xlsm workbooks are saved again, each in its own format; for any
                ' other format the output stream stays empty and the original Content is kept.
                Dim lDocument = New Workbook(lDocumentStream)

                If lDocument.BuiltInDocumentProperties.Author = "template.author@vendor.example" Then

                  lDocument.BuiltInDocumentProperties.Author = String.Empty

                  Using lOutStream As New System.IO.MemoryStream

                    ' Save template
                    Select Case lDocument.FileFormat
                      Case FileFormatType.Xlsx
                        lDocument.Save(lOutStream, Aspose.Cells.SaveFormat.Xlsx)
                      Case FileFormatType.Xlsm
                        lDocument.Save(lOutStream, Aspose.Cells.SaveFormat.Xlsm)
                    End Select

                    ' The length check keeps an empty save from overwriting Content; lVarChanges
                    ' is still set below, so the report is persisted even when the bytes did not
                    ' change.
                    If lOutStream.Length > 0 Then lTemplate.SetPropertyValue("Content", lOutStream.ToArray)

                  End Using

                  lVarChanges = True
                End If
              End Using

            Next

            ' Persist updated template object
            If lVarChanges Then lRepositoryEntityModel.Persist(lExcel, lRepository)

          Next

          ' Each value table's rows are packed into one Content blob as length-prefixed strings
          ' from BinaryWriter, alternating UserMatch and Code. For example, two rows give
          ' UserMatch1, Code1, UserMatch2, Code2, so readers must read them back in pairs in that
          ' order.
          For Each lValueTable In lRepository.QueryEntities("ValueTable")

            Using lStream As New System.IO.MemoryStream
              Using lWriter As New System.IO.BinaryWriter(lStream)

                ' Store object representations(serialized) in one blob
                For Each lRow In lValueTable.GetChildEntityList("Rows").Entities
                  lWriter.Write(lRow.GetPropertyValueAs(Of String)("UserMatch"))
                  ' Only the Code of the first portion of each row's Value expression is kept; a
                  ' row with no portions, or a null string, throws and rolls back the upgrade.
                  lWriter.Write(lRow.GetPropertyValueAs(Of AbstractComponentEntity)("Value").GetChildEntityList("Portions").Entities(0).GetPropertyValueAs(Of String)("Code"))
                Next

              End Using

              ' ToArray is called after the writer has been disposed, which flushes it; a
              ' MemoryStream still returns its bytes after it is closed.
              lValueTable.SetPropertyValue("Content", lStream.ToArray)
              ' Rows are removed only after the blob has been built from them.
              lValueTable.RemoveChildEntityList("Rows")

            End Using

            lRepositoryEntityModel.Persist(lValueTable, lRepository)

          Next


          ' 4. Sender address now interpreted as expression
          For Each lTask In lRepository.QueryEntities("Task")

            ' Reset for each task, so only tasks that contain a SendEMailAction at some nesting
            ' depth are persisted again.
            lChanges = False

            ' CollectActions returns actions from every nesting level, so e-mail actions inside
            ' container actions are converted too.
            For Each lAction In CollectActions(lTask.GetChildEntityList("Actions").Entities)

              If lAction.EntityTypeName = "SendEMailAction" Then

                ' NOTE: previously mandatory
                If Not lAction.HasProperty("CustomSenderEMailAddress") OrElse
                   lAction.GetPropertyValueAs(Of String)("CustomSenderEMailAddress") = String.Empty Then
                  lAction.SetPropertyValue("CustomSenderEMailAddress", Nothing)
                Else
                  lExpression = New AbstractComponentEntity("Expression")
                  lCodeExpressionPortion = New AbstractComponentEntity("VbNetCodeExpressionPortion")
                  lCodeExpressionPortion.SetPropertyValue("Code", """" + lAction.GetPropertyValueAs(Of String)("CustomSenderEMailAddress") + """")
                  lPortions = New ChildAbstractEntityList("Portions", False)
                  lPortions.Entities.Add(lCodeExpressionPortion)
                  lExpression.SetChildEntityList(lPortions)
                  lAction.SetPropertyValue("CustomSenderEMailAddress", lExpression)
                End If

                ' The reply-to address gets the same treatment: missing or empty becomes Nothing,
                ' anything else becomes a quoted code expression.
                If Not lAction.HasProperty("CustomReplyToEMailAddress") OrElse
                    lAction.GetPropertyValueAs(Of String)("CustomReplyToEMailAddress") = String.Empty Then
                  lAction.SetPropertyValue("CustomReplyToEMailAddress", Nothing)
                Else
                  lExpression = New AbstractComponentEntity("Expression")
                  lCodeExpressionPortion = New AbstractComponentEntity("VbNetCodeExpressionPortion")
                  lCodeExpressionPortion.SetPropertyValue("Code", """" + lAction.GetPropertyValueAs(Of String)("CustomReplyToEMailAddress") + """")
                  lPortions = New ChildAbstractEntityList("Portions", False)
                  lPortions.Entities.Add(lCodeExpressionPortion)
                  lExpression.SetChildEntityList(lPortions)
                  lAction.SetPropertyValue("CustomReplyToEMailAddress", lExpression)
                End If

                ' Every SendEMailAction marks the task as changed, even when both addresses were
                ' only set to Nothing.
                lChanges = True
              End If
            Next

            ' Persist updated task object
            If lChanges Then lRepositoryEntityModel.Persist(lTask, lRepository)

          Next


          ' Set repository version number to latest version number:
          lRepository.SetVersionNumber(3002000100)

          ' Commit database transaction
          lRepository.CommitTransaction()

        Catch ex As Exception

          ' On any failure the transaction is rolled back and the exception is rethrown, so no
          ' partial migration and no new version number are kept.
          LogWriter.WriteWarning(ex, "Error occurred. Rolling back transaction.")

          ' Undo database transaction:
          lRepository.RollbackTransaction()

          ' A bare Throw rethrows the original exception with its stack trace, so the caller still
          ' sees that the upgrade failed.
          Throw
        End Try

      End Using
    End Sub

    ''' <summary>
    ''' Flattens the actions depth-first, putting each parent before its children; for A (with
    ''' children B and C) followed by D, the result is A, B, C, D.
    ''' </summary>
    Private Shared Function CollectActions(pActions As AbstractComponentEntityList) As IEnumerable(Of AbstractComponentEntity)
      Dim lActions As New List(Of AbstractComponentEntity)

      For Each lAction In pActions
        CollectActions(lAction, lActions)
      Next

      Return lActions
    End Function

    ''' <summary>
    ''' Adds the action, then recurses into its own Actions list when it has one; actions without
    ''' that list end the recursion.
    ''' </summary>
    Private Shared Sub CollectActions(pAction As AbstractComponentEntity, pActions As List(Of AbstractComponentEntity))

      pActions.Add(pAction)
      If pAction.HasChildEntityList("Actions") Then
        For Each lChildAction In pAction.GetChildEntityList("Actions").Entities
          CollectActions(lChildAction, pActions)
        Next
      End If

    End Sub

  End Class

End Namespace
