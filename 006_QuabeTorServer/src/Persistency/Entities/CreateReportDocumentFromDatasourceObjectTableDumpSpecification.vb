' Builds a report document from a table dump of a single datasource object, fetched through the
' current task's connector and titled by evaluating an expression. Validation requires both the
' object reference and the title expression. The caption, log parameters, workspace and creation
' code all dereference DatasourceObject and its Datasource without checking for Nothing.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
  Partial Class CreateReportDocumentFromDatasourceObjectTableDumpSpecification
    Inherits CreateReportDocumentSpecification

#Region "Attributes"

    <EntityProperty()> Friend Property DatasourceObject As DatasourceObjectReference = Nothing

    <EntityProperty()> Friend Property ReportDocumentTitle As Expression = Nothing


#End Region

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      ' Each check adds to the result instead of returning early, so both missing properties can
      ' be reported together.
      If ReportDocumentTitle Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("ReportDocumentTitle"))

      'Make sure that there actually is a datasource object specified.
      If DatasourceObject Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("DatasourceObject"))
    End Sub

    Friend Overloads Overrides Function GetFormattedActionCaption(pReportDocumentName As String) As LocalizableString
      ' These three values follow the same order as those returned by
      ' GetStartExecutionLogEntryParameters.
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), pReportDocumentName, DatasourceObject.GetDatasourceObjectTitle(), DatasourceObject.Datasource.Name)
    End Function

    Friend Overrides Function GetWorkspace() As Workspace
      Return DatasourceObject.Datasource.Workspace
    End Function

    Protected Overrides Function PerformReportDocumentCreation() As Report.ReportDocumentCreationResult
      Dim lContent() As Byte = Nothing

      ' The inherited FileType selects the dump format, and the same value is set on the document
      ' below.
      lContent = TaskExecutionContext.Current.GetDatasourceConnector(DatasourceObject.Datasource).ExtractTableDump(DatasourceObject.ObjectId, FileType)

      Dim lReportDocument As New ReportDocument With {
        .Content = lContent,
        .Title = ReportDocumentTitle.EvaluateScalar(Of String)()
      }
      lReportDocument.SetOriginDatasourceObject(DatasourceObject)
      lReportDocument.FileType = FileType

      Return Report.ReportDocumentCreationResult.FromSuccess(lReportDocument)
    End Function

    Friend Overrides Function GetStartExecutionLogEntryParameters(pReportDocumentName As String) As LocalizableString()
      Return {pReportDocumentName, DatasourceObject.GetDatasourceObjectTitle(), DatasourceObject.Datasource.Name}
    End Function
  End Class
End Namespace
