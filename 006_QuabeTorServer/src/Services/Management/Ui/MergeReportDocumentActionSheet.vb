' Edits a merge-report-document action: which created report document to merge into, the content
' to merge, the merge type and, optionally, a new report document with its own name and title
' expression. The target drop-down lists the report documents created in the current action
' hierarchy. The content editor is offered only external files, report documents and file
' collections. The create-new checkbox enables the name and title fields, and saving clears those
' values when it is off. After a save, a renamed new report document is renamed throughout the
' action hierarchy.
Namespace Services.Management.Ui
Friend Class MergeReportDocumentActionSheet
    Inherits ActionSheet(Of Persistency.Entities.MergeReportDocumentAction)

#Region "General Page"
    Private WithEvents GeneralPage_ReportDocumentNameField As New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.MergeReportDocumentActionSheet.GeneralPage.ReportDocumentNameField.Title@]")

    ''' <summary>
    ''' Built in a field initializer, so ManagementServiceContext must already know the current
    ''' hierarchy and parent action when the sheet is constructed.
    ''' </summary>
    Private WithEvents GeneralPage_ContentReferenceEditor As New ContentReferenceEditor(ManagementServiceContext.GetCurrentActionHierarchy, ManagementServiceContext.GetCurrentParentAction)
    Private WithEvents GeneralPage_MergeTypeField As New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.MergeReportDocumentActionSheet.GeneralPage.MergeTypeField.Title@]")
    Private WithEvents GeneralPage_CreateNewReportDocumentField As New QuabeTor.Server.Ui.CheckboxField("[@ManagementService.Ui.MergeReportDocumentActionSheet.GeneralPage.CreateNewReportDocumentField.Title@]")
    Private WithEvents GeneralPage_NewReportDocumentNameField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.MergeReportDocumentActionSheet.GeneralPage.NewReportDocumentNameField.Title@]")
    Private WithEvents GeneralPage_NewReportDocumentTitleField As New QuabeTor.Server.Ui.ExpressionField("[@ManagementService.Ui.MergeReportDocumentActionSheet.GeneralPage.NewReportDocumentTitleField.Title@]", QuabeTor.Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)
#End Region

#Region "Constructors"
    Friend Sub New(pMergeReportDocumentAction As Persistency.Entities.MergeReportDocumentAction)
        MyBase.New(QuabeTor.Server.Ui.Symbol.MergeDocuments, pMergeReportDocumentAction)
        Initialize()
    End Sub

    ''' <summary>
    ''' Chains with Nothing as the action, so Initialize runs once through the main constructor.
    ''' </summary>
    Friend Sub New()
        Me.New(Nothing)
    End Sub
#End Region

#Region "Methods"

#Region "Initialize UI"
    Protected Overrides Sub InitializeUi()
        MyBase.InitializeUi()

        With Pages.AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.MergeReportDocumentActionSheet.GeneralPage.Title@]")).Components.AddItem(New QuabeTor.Server.Ui.Group).CastAs(Of QuabeTor.Server.Ui.Group).Components

            .Add(GeneralPage_ReportDocumentNameField)

            With GeneralPage_ContentReferenceEditor
                .Width = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
                .AvailableContentTypes = {Persistency.Entities.ContentReference.ContentReferenceContentType.ExternalFile,
                                          Persistency.Entities.ContentReference.ContentReferenceContentType.ReportDocument,
                                          Persistency.Entities.ContentReference.ContentReferenceContentType.FileCollection}
            End With
            .Add(GeneralPage_ContentReferenceEditor)

            .Add(GeneralPage_MergeTypeField)

            .Add(GeneralPage_CreateNewReportDocumentField)
            ' The name and title fields follow the checkbox; both start disabled below, and only
            ' this handler enables them.
            AddHandler GeneralPage_CreateNewReportDocumentField.CheckedChanged, Sub()
                                                                                    GeneralPage_NewReportDocumentNameField.Enabled = GeneralPage_CreateNewReportDocumentField.Checked
                                                                                    GeneralPage_NewReportDocumentTitleField.Enabled = GeneralPage_CreateNewReportDocumentField.Checked
                                                                                End Sub
            GeneralPage_NewReportDocumentNameField.Enabled = False
            .Add(GeneralPage_NewReportDocumentNameField)
            GeneralPage_NewReportDocumentTitleField.Enabled = False
            .Add(GeneralPage_NewReportDocumentTitleField)

        End With

        InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
        Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(600)
    End Function
    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
        ' Fixed height of 395 (305 + 90).
        Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(305 + 90)
    End Function
#End Region

#Region "Load Supporting Data"
    Protected Overrides Sub LoadSupportingData()
        MyBase.LoadSupportingData()

        With GeneralPage_ReportDocumentNameField.Items
            ' Cleared first so a repeated load does not append the same report document names
            ' twice.
            .Clear()
            For Each lCreatedReportDocumentInformation As Persistency.Entities.ReportDocumentCreatingAction.CreatedReportDocumentInformation In ManagementServiceContext.GetCurrentActionHierarchy.GetCreatedReportDocumentInformations
                ' Each item uses the report document's name for all three values, so the saved
                ' ReportDocumentName is that name.
                .Add(New QuabeTor.Server.Ui.DropDownInput.DropDownItem(lCreatedReportDocumentInformation.Name, lCreatedReportDocumentInformation.Name, lCreatedReportDocumentInformation.Name))
            Next
        End With

        ' Selects the first created report document, or none when the hierarchy has not created
        ' any yet.
        GeneralPage_ReportDocumentNameField.SelectFirstOrNone()

        ' Merge type tags are enum values, which SelectItemByTag and GetSelectedTag below rely on.
        GeneralPage_MergeTypeField.PopulateEnumValues(Of Persistency.Entities.MergeReportDocumentAction.MergeReportDocumentActionMergeType)()
    End Sub
#End Region

#Region "User Interface <-> Entity"
    Protected Overrides Sub LoadEntityIntoUserInterface()
        MyBase.LoadEntityIntoUserInterface()

        GeneralPage_ReportDocumentNameField.SelectItemByTag(Entity.ReportDocumentName)
        GeneralPage_ContentReferenceEditor.Entity = Entity.ContentReference

        GeneralPage_MergeTypeField.SelectItemByTag(Entity.MergeType)

        GeneralPage_CreateNewReportDocumentField.Checked = Entity.CreateNewReportDocument
        GeneralPage_NewReportDocumentNameField.Text = Entity.NewReportDocumentName
        GeneralPage_NewReportDocumentTitleField.Expression = Entity.NewReportDocumentTitle
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
        MyBase.WriteEntityFromUserInterface()

        ' Nothing when no report document is selected.
        Entity.ReportDocumentName = GeneralPage_ReportDocumentNameField.GetSelectedTag(Of String)(Nothing)
        Entity.ContentReference = GeneralPage_ContentReferenceEditor.GetEntity()

        ' Nothing here becomes the enum's zero value, which is what MergeType gets when no merge
        ' type is selected.
        Entity.MergeType = GeneralPage_MergeTypeField.GetSelectedTag(Of Persistency.Entities.MergeReportDocumentAction.MergeReportDocumentActionMergeType)(Nothing)

        Entity.CreateNewReportDocument = GeneralPage_CreateNewReportDocumentField.Checked
        ' The name and title are kept only while the checkbox is ticked; otherwise the name
        ' becomes an empty string and the title Nothing, so text left in a disabled field is not
        ' stored on the entity.
        If Entity.CreateNewReportDocument Then
            Entity.NewReportDocumentName = GeneralPage_NewReportDocumentNameField.Text
            Entity.NewReportDocumentTitle = GeneralPage_NewReportDocumentTitleField.Expression
        Else
            Entity.NewReportDocumentName = String.Empty
            Entity.NewReportDocumentTitle = Nothing
        End If
    End Sub
#End Region

#Region "Business Logic"
    ''' <summary>
    ''' Runs the rename only for an edited action (pOriginalEntity not Nothing) where both versions
    ''' create a new report document and the name differs. Example: renaming "Summary" to "Totals"
    ''' calls UpdateReportDocumentNames("Summary", "Totals"). Switching CreateNewReportDocument off
    ''' blanks the name and fails the check, so no rename happens.
    ''' </summary>
    Protected Overrides Sub AfterEntitySaved(pOriginalEntity As Persistency.Entities.MergeReportDocumentAction, pCurrentEntity As Persistency.Entities.MergeReportDocumentAction)
        ' If report document name changed...
        If pOriginalEntity IsNot Nothing AndAlso pCurrentEntity.CreateNewReportDocument AndAlso pOriginalEntity.CreateNewReportDocument AndAlso pCurrentEntity.NewReportDocumentName <> pOriginalEntity.NewReportDocumentName Then

            ' Update the new report document name across the entire action tree (wherever integrated)
            ManagementServiceContext.GetCurrentActionHierarchy.UpdateReportDocumentNames(pOriginalEntity.NewReportDocumentName, pCurrentEntity.NewReportDocumentName)
        End If
    End Sub
#End Region

#End Region

End Class
End Namespace
