Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
<Model.Entity(False, False)> _
Friend MustInherit Class CreateReportDocumentSpecification
   Inherits ComponentEntity

#Region "Properties"
   ''' <summary>
   ''' Gets or sets the type of the file that should be created by this specification.
   ''' </summary>
   <EntityProperty()> _
   Friend Property FileType As Io.FileType = Io.FileType.Unknown

   ''' <summary>
   ''' Gets or sets the settings that are specific to the file type.
   ''' </summary>
   <EntityProperty()> _
   Friend Property FileTypeSettings As FileTypeSettings = Nothing

   ''' <summary>
   ''' Gets the custom actions that should be executed to prepare for the report document specified by this object.
   ''' </summary>
   <ChildEntityList()> _
   Friend ReadOnly Property CustomPreparationActions As EntityList(Of Entities.Action) = New EntityList(Of Entities.Action)
#End Region

#Region "Methods"
#Region "Class-specific methods"
   Friend MustOverride Function GetFormattedActionCaption(pReportDocumentName As String) As Localization.LocalizableString
   Friend MustOverride Function GetWorkspace() As Workspace

   ''' <summary>
   ''' FileTypeSettings are applied only to a successful result and only when set; other results are
   ''' returned unchanged. PerformReportDocumentCreation must not return Nothing, because its Type
   ''' is read.
   ''' </summary>
   Friend Function CreateReportDocument() As Report.ReportDocumentCreationResult
      Dim lResult As Report.ReportDocumentCreationResult = Nothing

      lResult = Me.PerformReportDocumentCreation()
      If (lResult.Type = Report.ReportDocumentCreationResultType.Success AndAlso Me.FileTypeSettings IsNot Nothing) Then Me.FileTypeSettings.Apply(lResult.ReportDocument)

      Return lResult
   End Function

   Protected MustOverride Function PerformReportDocumentCreation() As Report.ReportDocumentCreationResult
   Friend MustOverride Function GetStartExecutionLogEntryParameters(pReportDocumentName As String) As Localization.LocalizableString()
#End Region
#End Region
End Class
End Namespace
