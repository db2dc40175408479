' Workflow action that splits a named report document into pieces and writes each piece to disk.
' ExecuteAction asks the current task execution context to do the split, passing the target file
' type, resolution and output path expression. It then creates each piece's folder and writes its
' bytes. Every written path is appended to log text kept in the context, and the finished log
' entry reads that text. The shared functions list which source types can be split and which
' target types each of them allows.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
<Action(ActionHierarchyType.FullActionHierarchy)>
Friend Class SaveSplittedReportDocumentToFileSystemAction
  Inherits Action

  <EntityProperty()>
  Friend Property ReportDocumentName As String = String.Empty

  <EntityProperty()>
  Friend Property TargetFileType As FileType = FileType.ZipFile

  <EntityProperty()>
  Friend Property Dpi As Int16 = 300S

  <EntityProperty()>
  Friend Property OutputPath As Expression = Nothing

  Private Property CachedExecutionLogEntryAdditionalInformation As String
    Get
      Return CType(TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation"), String)
    End Get

    Set(value As String)
      TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = value
    End Set
  End Property

  Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
    MyBase.CollectValidationMessages(pResult)

    If ReportDocumentName = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("ReportDocumentName"))

    If OutputPath Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("OutputPath"))
  End Sub

  Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
    Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType, "Action"), CType(ReportDocumentName, Localization.LocalizableString))
  End Function

  Friend Overrides Function ExecuteAction() As Boolean
    ' The text is reset to the header first because the shared context value may still hold
    ' another action's text. Each written piece then adds one line, so a split that returns no
    ' pieces logs only the header.
    CachedExecutionLogEntryAdditionalInformation = "FILE PATHS:"
    Dim lSplittedReportDocuments() As TaskExecutionContext.SplittedReportDocument = TaskExecutionContext.Current.SplitReportDocument(ReportDocumentName, TargetFileType, Dpi, OutputPath)
    For Each lSplittedReportDocument As TaskExecutionContext.SplittedReportDocument In lSplittedReportDocuments
      ' CreateDirectory does nothing when the folder already exists. WriteAllBytes replaces any
      ' file already at that path.
      System.IO.Directory.CreateDirectory(IoSupporter.GetDirectoryPath(lSplittedReportDocument.PathOrName))
      System.IO.File.WriteAllBytes(lSplittedReportDocument.PathOrName, lSplittedReportDocument.Content)
      CachedExecutionLogEntryAdditionalInformation &= Environment.NewLine & lSplittedReportDocument.PathOrName
    Next

    Return True
  End Function

  Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
    Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.SavingSplittedReportDocumentToFileSystem.Message@]", New Localization.LocalizableString() {CType(ReportDocumentName, Localization.LocalizableString)}, String.Empty, String.Empty)
  End Function

  Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
    Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedSavingSplittedReportDocumentToFileSystem.Message@]", New Localization.LocalizableString() {}, CachedExecutionLogEntryAdditionalInformation, String.Empty)
  End Function

#Region "Static Methods"

  ''' <summary>
  ''' Unknown is listed as a pseudo-entry. GetTargetFileTypes answers it with the union of the
  ''' targets of every other type listed here.
  ''' </summary>
  Friend Shared Function GetSplittableFileTypes() As FileType()
    Return New FileType() {FileType.AdobePdfDocument, FileType.MicrosoftExcelWorkbook, FileType.MicrosoftExcelMacroEnabledWorkbook, FileType.MicrosoftPowerPointPresentation, FileType.MicrosoftWordDocument, FileType.Unknown}
  End Function

  Friend Shared Function GetTargetFileTypes(pSplittedFileType As FileType) As FileType()
    Dim lResult() As FileType

    Dim lUniqueVirtualFileTypes As List(Of FileType) = Nothing
    Select Case pSplittedFileType
      Case FileType.AdobePdfDocument
        lResult = New FileType() {FileType.AdobePdfDocument, FileType.BmpImage, FileType.PngImage, FileType.JpegImage}
      Case FileType.MicrosoftExcelWorkbook, FileType.MicrosoftExcelMacroEnabledWorkbook
        lResult = New FileType() {FileType.MicrosoftExcelWorkbook, FileType.MicrosoftExcelMacroEnabledWorkbook, FileType.BmpImage, FileType.PngImage, FileType.JpegImage}
      Case FileType.MicrosoftPowerPointPresentation
        lResult = New FileType() {FileType.BmpImage, FileType.PngImage, FileType.JpegImage}
      Case FileType.MicrosoftWordDocument
        lResult = New FileType() {FileType.BmpImage, FileType.PngImage, FileType.JpegImage}
      ' This case returns the union of the targets of every other splittable type, in the order
      ' each type is first seen. Unknown is skipped in the loop because recursing on it would
      ' enter this case again without end. Trace: PDF adds Pdf, Bmp, Png and Jpeg, and the Excel
      ' workbook adds both Excel types. The macro-enabled workbook, PowerPoint and Word add
      ' nothing new, which leaves six types.
      Case FileType.Unknown
        lUniqueVirtualFileTypes = New List(Of FileType)
        For Each lSplittableFileType As FileType In GetSplittableFileTypes()
          If lSplittableFileType <> FileType.Unknown Then
            For Each lTargetFileType As FileType In GetTargetFileTypes(lSplittableFileType)
              If Not lUniqueVirtualFileTypes.Contains(lTargetFileType) Then lUniqueVirtualFileTypes.Add(lTargetFileType)
            Next lTargetFileType
          End If
        Next lSplittableFileType
        lResult = lUniqueVirtualFileTypes.ToArray
      ' Types outside the splittable list get an empty array rather than Nothing, so callers can
      ' loop over the result without a null check.
      Case Else
        lResult = {}
    End Select

    Return lResult
  End Function

#End Region
End Class
End Namespace
