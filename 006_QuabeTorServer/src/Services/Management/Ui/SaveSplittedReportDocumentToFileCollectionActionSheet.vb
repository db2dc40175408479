' Builds the editing sheet for an action that saves a split report document into a file
' collection. LoadSupportingData fills the report document list with only the created documents
' whose file type is splittable, and fills the file collection list from the current action
' hierarchy. Changing the selected report document rebuilds the target file type choices for that
' document's type. Changing the target type enables the DPI field only for raster image formats.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.DropDownInput

Namespace Services.Management.Ui
  Friend Class SaveSplittedReportDocumentToFileCollectionActionSheet
    Inherits ActionSheet(Of SaveSplittedReportDocumentToFileCollectionAction)

#Region "UI"

#Region "Controls"

#Region "General page"

    Private ReadOnly Property GeneralPage_ReportDocumentNameField As New DropDownField("[@ManagementService.Ui.SaveSplittedReportDocumentToFileCollectionActionSheet.GeneralPage.ReportDocumentNameField.Title@]")
    Private ReadOnly Property GeneralPage_FileCollectionNameField As New DropDownField("[@ManagementService.Ui.SaveSplittedReportDocumentToFileCollectionActionSheet.GeneralPage.FileCollectionNameField.Title@]")
    Private ReadOnly Property GeneralPage_TargetFileTypeField As New DropDownField("[@ManagementService.Ui.SaveSplittedReportDocumentToFileCollectionActionSheet.GeneralPage.TargetFileTypeField.Title@]")
    ''' <summary>
    ''' Accepts values from 10 to 2000, a range that fits the Short the value is converted to in
    ''' WriteEntityFromUserInterface.
    ''' </summary>
    Private ReadOnly Property GeneralPage_DpiField As New NumberField("[@ManagementService.Ui.SaveSplittedReportDocumentToFileCollectionActionSheet.GeneralPage.DpiField.Title@]", 10, 2000)
    Private ReadOnly Property GeneralPage_OutputFileNameField As New ExpressionField("[@ManagementService.Ui.SaveSplittedReportDocumentToFileCollectionActionSheet.GeneralPage.OutputFileNameField.Title@]", ExpressionField.ExpressionType.SplittedReportDocumentOutputPath)

#End Region

#End Region

    Friend Sub New(pSaveSplittedReportDocumentToFileCollectionAction As SaveSplittedReportDocumentToFileCollectionAction)
      MyBase.New(Symbol.Save, pSaveSplittedReportDocumentToFileCollectionAction)

      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      Dim lGeneralPage = Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.SaveSplittedReportDocumentToFileSystemActionSheet.GeneralPage.Title@]"))
      Dim lTargetGroupComponentCollection = lGeneralPage.Components.AddItem(New Group).CastAs(Of Group).Components

      lTargetGroupComponentCollection.Add(GeneralPage_ReportDocumentNameField)
      ' The target file types depend on the source document's file type, so the list is rebuilt
      ' whenever the selected report document changes.
      AddHandler GeneralPage_ReportDocumentNameField.SelectionChanged, Sub() ReloadTargetFileTypes()
      lTargetGroupComponentCollection.Add(GeneralPage_FileCollectionNameField)
      lTargetGroupComponentCollection.Add(GeneralPage_TargetFileTypeField)
      ' Re-evaluates whether the DPI field is enabled each time the target type changes.
      AddHandler GeneralPage_TargetFileTypeField.SelectionChanged, Sub() UpdateUserInterface()
      lTargetGroupComponentCollection.Add(GeneralPage_DpiField)
      lTargetGroupComponentCollection.Add(GeneralPage_OutputFileNameField)

      InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(700)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(328)
    End Function

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      With GeneralPage_ReportDocumentNameField.Items
        .Clear()

        For Each lCreatedReportDocumentInformation In ManagementServiceContext.GetCurrentActionHierarchy.GetCreatedReportDocumentInformations
          ' Documents whose type is not splittable are left out, so only documents this action can
          ' split can be chosen.
          If SaveSplittedReportDocumentToFileSystemAction.GetSplittableFileTypes.Contains(lCreatedReportDocumentInformation.FileType) Then
            ' The name serves as tag, value and caption alike, so the entity stores the plain
            ' document name.
            .Add(New DropDownItem(lCreatedReportDocumentInformation.Name, lCreatedReportDocumentInformation.Name, lCreatedReportDocumentInformation.Name))
          End If
        Next lCreatedReportDocumentInformation

      End With

      GeneralPage_ReportDocumentNameField.SelectFirstOrNone()

      With GeneralPage_FileCollectionNameField.Items
        .Clear()

        For Each lFileCollectionName In ManagementServiceContext.GetCurrentActionHierarchy.GetFileCollectionNames
          .Add(New DropDownItem(lFileCollectionName, lFileCollectionName, lFileCollectionName))
        Next lFileCollectionName

      End With

      GeneralPage_FileCollectionNameField.SelectFirstOrNone()
    End Sub

    Private Sub ReloadTargetFileTypes()
      ' A missing selection passes Nothing to the lookup, and a lookup that returns Nothing leaves
      ' the target type list empty.
      Dim lCreatedReportDocumentInformation As ReportDocumentCreatingAction.CreatedReportDocumentInformation = Nothing

      lCreatedReportDocumentInformation = ManagementServiceContext.GetCurrentActionHierarchy.GetCreatedReportDocumentInformation(GeneralPage_ReportDocumentNameField.GetSelectedTag(Of String)(Nothing))

      With GeneralPage_TargetFileTypeField
        .Items.Clear()

        If lCreatedReportDocumentInformation IsNot Nothing Then
          .PopulateSelectedEnumValues(Of FileType)(SaveSplittedReportDocumentToFileSystemAction.GetTargetFileTypes(lCreatedReportDocumentInformation.FileType))
        End If
      End With
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' The report document is selected before the target file type because the target choices
      ' come from ReloadTargetFileTypes for the selected document.
      GeneralPage_ReportDocumentNameField.SelectItemByTag(Entity.ReportDocumentName)
      GeneralPage_FileCollectionNameField.SelectItemByTag(Entity.FileCollectionName)
      GeneralPage_TargetFileTypeField.SelectItemByTag(Entity.TargetFileType)
      GeneralPage_DpiField.Value = Entity.Dpi
      GeneralPage_OutputFileNameField.Expression = Entity.OutputFileName
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      Entity.ReportDocumentName = GeneralPage_ReportDocumentNameField.GetSelectedTag(Of String)(Nothing)
      Entity.FileCollectionName = GeneralPage_FileCollectionNameField.GetSelectedTag(Of String)(Nothing)
      ' With no target type selected, PDF is saved by default.
      Entity.TargetFileType = GeneralPage_TargetFileTypeField.GetSelectedTag(Of FileType)(FileType.AdobePdfDocument)
      ' The narrowing conversion stays in range because the field is limited to 10 to 2000.
      Entity.Dpi = CShort(GeneralPage_DpiField.Value)
      Entity.OutputFileName = GeneralPage_OutputFileNameField.Expression
    End Sub

    Protected Overrides Sub UpdateUserInterface()
      MyBase.UpdateUserInterface()

      ' Only BMP, JPEG and PNG output use the DPI value; every other type, including the PDF
      ' fallback when nothing is selected, disables the field.
      Select Case GeneralPage_TargetFileTypeField.GetSelectedTag(Of FileType)(FileType.AdobePdfDocument)
        Case FileType.BmpImage, FileType.JpegImage, FileType.PngImage
          GeneralPage_DpiField.Enabled = True
        Case Else
          GeneralPage_DpiField.Enabled = False
      End Select
    End Sub

#End Region

  End Class
End Namespace
