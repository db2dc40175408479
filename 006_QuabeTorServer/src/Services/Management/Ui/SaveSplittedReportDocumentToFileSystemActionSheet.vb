' Edits a SaveSplittedReportDocumentToFileSystemAction: which earlier-created report document to
' split, the target file type, a DPI value and an output-path expression. The report-name list
' holds documents created within the current action hierarchy whose file type is splittable.
' Changing the name refills the target types through ReloadTargetFileTypes. Changing the target
' type calls UpdateUserInterface, which enables the DPI field only for JPEG, PNG and BMP. Because
' the target list depends on the chosen name, the name has to be selected before the target type.
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class SaveSplittedReportDocumentToFileSystemActionSheet
    Inherits ActionSheet(Of SaveSplittedReportDocumentToFileSystemAction)

    Friend Sub New(pSaveSplittedReportDocumentToFileSystemAction As SaveSplittedReportDocumentToFileSystemAction)
      MyBase.New(Symbol.Save, pSaveSplittedReportDocumentToFileSystemAction)

      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Private ReadOnly Property GeneralPage_ReportDocumentNameField As New DropDownField("[@ManagementService.Ui.SaveSplittedReportDocumentToFileSystemActionSheet.GeneralPage.ReportDocumentNameField.Title@]")
    Private ReadOnly Property GeneralPage_TargetFileTypeField As New DropDownField("[@ManagementService.Ui.SaveSplittedReportDocumentToFileSystemActionSheet.GeneralPage.TargetFileTypeField.Title@]")
    ''' <summary>
    ''' The field is limited to 10 through 2000, which keeps the value well within Short range for
    ''' the CShort on write.
    ''' </summary>
    Private ReadOnly Property GeneralPage_DpiField As New NumberField("[@ManagementService.Ui.SaveSplittedReportDocumentToFileSystemActionSheet.GeneralPage.DpiField.Title@]", 10, 2000)
    Private ReadOnly Property GeneralPage_OutputPathField As New ExpressionField("[@ManagementService.Ui.SaveSplittedReportDocumentToFileSystemActionSheet.GeneralPage.OutputPathField.Title@]", ExpressionField.ExpressionType.SplittedReportDocumentOutputPath)

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      Dim lGeneralPageGroupComponents As ComponentCollection(Of Component) = Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.SaveSplittedReportDocumentToFileSystemActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group)().Components
      lGeneralPageGroupComponents.Add(GeneralPage_ReportDocumentNameField)
      ' The allowed target types depend on the source document's file type, so they are reloaded
      ' whenever the selected name changes.
      AddHandler GeneralPage_ReportDocumentNameField.SelectionChanged, Sub() ReloadTargetFileTypes()
      lGeneralPageGroupComponents.Add(GeneralPage_TargetFileTypeField)
      ' A new target type can switch the DPI field on or off.
      AddHandler GeneralPage_TargetFileTypeField.SelectionChanged, Sub() UpdateUserInterface()
      lGeneralPageGroupComponents.Add(GeneralPage_DpiField)
      lGeneralPageGroupComponents.Add(GeneralPage_OutputPathField)

      InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(700)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(290)
    End Function

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      With GeneralPage_ReportDocumentNameField.Items
        .Clear()

        ' Only documents created by actions in the current hierarchy are offered, and only when
        ' their file type is among the splittable ones.
        For Each lCreatedReportDocumentInformation As ReportDocumentCreatingAction.CreatedReportDocumentInformation In ManagementServiceContext.GetCurrentActionHierarchy.GetCreatedReportDocumentInformations
          If SaveSplittedReportDocumentToFileSystemAction.GetSplittableFileTypes().Contains(lCreatedReportDocumentInformation.FileType) Then
            ' The name serves as key, shown text and tag, so the action refers to the document by
            ' its name.
            .Add(New DropDownInput.DropDownItem(lCreatedReportDocumentInformation.Name, lCreatedReportDocumentInformation.Name, lCreatedReportDocumentInformation.Name))
          End If
        Next
      End With

      GeneralPage_ReportDocumentNameField.SelectFirstOrNone()
    End Sub

    Private Sub ReloadTargetFileTypes()
      Dim lCreatedReportDocumentInformation As ReportDocumentCreatingAction.CreatedReportDocumentInformation = Nothing
      ' The lookup uses the selected name; if it yields Nothing, the target list is left empty.
      lCreatedReportDocumentInformation = ManagementServiceContext.GetCurrentActionHierarchy.GetCreatedReportDocumentInformation(GeneralPage_ReportDocumentNameField.GetSelectedTag(Of String)())

      With GeneralPage_TargetFileTypeField
        .Items.Clear()

        If lCreatedReportDocumentInformation IsNot Nothing Then
          ' Only the FileType values that GetTargetFileTypes returns for the source document's
          ' type are offered.
          .PopulateSelectedEnumValues(Of FileType)(SaveSplittedReportDocumentToFileSystemAction.GetTargetFileTypes(lCreatedReportDocumentInformation.FileType))
        End If
      End With
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' The name is selected before the target type so that, through the SelectionChanged handler,
      ' the target list already holds the types valid for this document.
      GeneralPage_ReportDocumentNameField.SelectItemByTag(Entity.ReportDocumentName)
      GeneralPage_TargetFileTypeField.SelectItemByTag(Entity.TargetFileType)
      GeneralPage_DpiField.Value = Entity.Dpi
      GeneralPage_OutputPathField.Expression = Entity.OutputPath
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      Entity.ReportDocumentName = GeneralPage_ReportDocumentNameField.GetSelectedTag(Of String)()
      ' When no target type is selected, AdobePdfDocument is written, the same default that
      ' UpdateUserInterface uses.
      Entity.TargetFileType = GeneralPage_TargetFileTypeField.GetSelectedTag(Of FileType)(FileType.AdobePdfDocument)
      ' CShort rounds any fractional part, and the field's range of 10 to 2000 fits in a Short.
      Entity.Dpi = CShort(GeneralPage_DpiField.Value)
      Entity.OutputPath = GeneralPage_OutputPathField.Expression
    End Sub

    Protected Overrides Sub UpdateUserInterface()
      MyBase.UpdateUserInterface()

      ' For example, picking PngImage enables DPI, while AdobePdfDocument, or no selection at all
      ' (which falls back to AdobePdfDocument), disables it.
      Select Case GeneralPage_TargetFileTypeField.GetSelectedTag(Of FileType)(FileType.AdobePdfDocument)
        Case FileType.JpegImage, FileType.PngImage, FileType.BmpImage
          GeneralPage_DpiField.Enabled = True
        Case Else
          GeneralPage_DpiField.Enabled = False
      End Select
    End Sub
  End Class
End Namespace
