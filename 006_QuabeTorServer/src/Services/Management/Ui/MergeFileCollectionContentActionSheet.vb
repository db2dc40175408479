' Editing sheet for a MergeFileCollectionContentAction, built from overrides of ActionSheet hooks.
' InitializeUi lays out the general page and then the appearance page. LoadSupportingData fills
' the file collection dropdown from the current action hierarchy and the file type dropdown from
' five fixed FileType values. LoadEntityIntoUserInterface and WriteEntityFromUserInterface copy
' the same four fields in opposite directions, selecting dropdown items by tag. AfterEntitySaved
' pushes a changed NewReportDocumentName to the action hierarchy.
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Class MergeFileCollectionContentActionSheet
    Inherits ActionSheet(Of MergeFileCollectionContentAction)

#Region "Controls"

    Private ReadOnly Property GeneralPage_FileCollectionNameField As New DropDownField("[@ManagementService.Ui.MergeFileCollectionContentActionSheet.GeneralPage.FileCollectionNameField.Title@]")
    Private ReadOnly Property GeneralPage_FileTypeField As New DropDownField("[@ManagementService.Ui.MergeFileCollectionContentActionSheet.GeneralPage.FileTypeField.Title@]")
    Private ReadOnly Property GeneralPage_NewReportDocumentNameField As New TextField("[@ManagementService.Ui.MergeFileCollectionContentActionSheet.GeneralPage.NewReportDocumentNameField.Title@]")
    Private ReadOnly Property GeneralPage_NewReportDocumentTitleField As New ExpressionField("[@ManagementService.Ui.MergeFileCollectionContentActionSheet.GeneralPage.NewReportDocumentTitleField.Title@]",
                                                                                          ExpressionField.ExpressionType.DefaultDynamic)
#End Region

    Friend Sub New(pMergeFileCollectionContentAction As MergeFileCollectionContentAction)
      MyBase.New(Symbol.MergeDocuments, pMergeFileCollectionContentAction)

      Me.Initialize()
    End Sub

    ''' <summary>
    ''' Delegates with a Nothing action, so the base receives no entity.
    ''' </summary>
    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()

      ' Base setup runs before this sheet's own page is added.
      MyBase.InitializeUi()

      With Me.Pages.AddItem(New SheetPage("[@ManagementService.Ui.MergeFileCollectionContentActionSheet.GeneralPage.Title@]")).Components _
        .AddItem(New Group).CastAs(Of Group).Components
        .Add(Me.GeneralPage_FileCollectionNameField)
        .Add(Me.GeneralPage_FileTypeField)
        .Add(Me.GeneralPage_NewReportDocumentNameField)
        .Add(Me.GeneralPage_NewReportDocumentTitleField)
      End With

      ' Adds the appearance page after the general page, which fixes the page order.
      Me.InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(395)
    End Function

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      With Me.GeneralPage_FileCollectionNameField.Items
        .Clear()
        ' The collection name serves as item key, caption and tag at once, so SelectItemByTag and
        ' GetSelectedTag work directly with the entity's FileCollectionName string.
        For Each lFileCollectionName As String In ManagementServiceContext.GetCurrentActionHierarchy.GetFileCollectionNames
          .Add(New DropDownInput.DropDownItem(lFileCollectionName, lFileCollectionName, lFileCollectionName))
        Next
      End With
      ' Leaves the first collection selected when names exist, or no selection when the hierarchy
      ' has none.
      Me.GeneralPage_FileCollectionNameField.SelectFirstOrNone()

      ' Only these five file types are offered, and each item's tag is the FileType value itself.
      Me.GeneralPage_FileTypeField.PopulateSelectedEnumValues(Of FileType)(FileType.AdobePdfDocument,
                                                                           FileType.MicrosoftExcelWorkbook, FileType.MicrosoftExcelMacroEnabledWorkbook,
                                                                           FileType.MicrosoftPowerPointPresentation,
                                                                           FileType.MicrosoftWordDocument)
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' Selection by tag can only match items that LoadSupportingData has already added to the
      ' dropdowns.
      Me.GeneralPage_FileCollectionNameField.SelectItemByTag(Me.Entity.FileCollectionName)
      Me.GeneralPage_FileTypeField.SelectItemByTag(Me.Entity.FileType)
      Me.GeneralPage_NewReportDocumentNameField.Text = Me.Entity.NewReportDocumentName
      Me.GeneralPage_NewReportDocumentTitleField.Expression = Me.Entity.NewReportDocumentTitle
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' With no collection selected, the entity gets Nothing. With no file type selected, it falls
      ' back to AdobePdfDocument.
      Me.Entity.FileCollectionName = Me.GeneralPage_FileCollectionNameField.GetSelectedTag(Of String)(Nothing)
      Me.Entity.FileType = Me.GeneralPage_FileTypeField.GetSelectedTag(Of FileType)(FileType.AdobePdfDocument)
      Me.Entity.NewReportDocumentName = Me.GeneralPage_NewReportDocumentNameField.Text
      Me.Entity.NewReportDocumentTitle = Me.GeneralPage_NewReportDocumentTitleField.Expression
    End Sub

    Protected Overrides Sub AfterEntitySaved(pOriginalEntity As MergeFileCollectionContentAction, pCurrentEntity As MergeFileCollectionContentAction)
      ' Runs only when an existing action was edited, not for a new one. For example, renaming
      ' "Summary" to "Overview" makes the hierarchy replace "Summary" with "Overview". An
      ' unchanged name skips the call.
      If pOriginalEntity IsNot Nothing AndAlso pCurrentEntity.NewReportDocumentName <> pOriginalEntity.NewReportDocumentName Then ManagementServiceContext.GetCurrentActionHierarchy.UpdateReportDocumentNames(pOriginalEntity.NewReportDocumentName, pCurrentEntity.NewReportDocumentName)
    End Sub

  End Class
End Namespace
