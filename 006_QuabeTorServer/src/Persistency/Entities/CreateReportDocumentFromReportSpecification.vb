' Creates a report document by running an existing stored report with the given file type and
' parameter values. The main job is passed straight to Report.CreateReportDocument. Validation
' requires Report to be set, because the caption, workspace and log members dereference it without
' a check.
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Localization

Namespace Persistency.Entities
    Friend Class CreateReportDocumentFromReportSpecification : Inherits CreateReportDocumentSpecification

#Region "Instance Properties"

        <EntityProperty()>
        Friend Property Report As Report = Nothing
        ''' <summary>
        ''' Child entity list holding the parameter values passed to the report on every run.
        ''' </summary>
        <ChildEntityList>
        Friend ReadOnly Property ParameterValues As New EntityList(Of ParameterValue)

#End Region

#Region "Instance Methods"

        Friend Sub New()

        End Sub

        ''' <summary>
        ''' The ParamArray values are appended to ParameterValues, so calling with no values leaves
        ''' the list empty.
        ''' </summary>
        Friend Sub New(pReport As Report, pFileType As FileType, pFileTypeSettings As FileTypeSettings, ParamArray pParameterValues As ParameterValue())

            Report = pReport
            Me.FileType = pFileType
            Me.FileTypeSettings = pFileTypeSettings
            ParameterValues.AddRange(pParameterValues)

        End Sub

        Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)

            MyBase.CollectValidationMessages(pResult)

            If Report Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Report)))

        End Sub

        Friend Overrides Function GetFormattedActionCaption(pReportDocumentName As String) As LocalizableString

            Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType, NameOf(Action)), {pReportDocumentName, Report.Name})

        End Function

        Friend Overrides Function GetWorkspace() As Workspace

            Return Report.Workspace

        End Function

        Protected Overrides Function PerformReportDocumentCreation() As Report.ReportDocumentCreationResult

            ' Uses the report's own templates, elements and workspace; nothing is built here.
            Return Report.CreateReportDocument(FileType, ParameterValues, CustomPreparationActions.ToArray)

        End Function

        Friend Overrides Function GetStartExecutionLogEntryParameters(pReportDocumentName As String) As LocalizableString()

            Return {pReportDocumentName, Report.Name}

        End Function

#End Region

    End Class
End Namespace
