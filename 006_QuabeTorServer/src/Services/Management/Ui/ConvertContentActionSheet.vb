' Provides an editor sheet for a convert-content action, which names source content, a target file
' type and settings for that type, plus a name and title for the new report document. The
' constructor hands the entity to the ActionSheet base and calls Initialize. InitializeUi builds a
' General page and a Settings page from property-held controls. The load and write overrides copy
' each entity value into its control and back again. After a save, a renamed report document name
' is passed on to the current action hierarchy.
Namespace Services.Management.Ui

  ''' <summary>
  ''' User interface used to edit convert report document action.
  ''' </summary>
  Friend Class ConvertContentActionSheet : Inherits ActionSheet(Of Persistency.Entities.ConvertContentAction)

#Region "Constructors"

    ''' <summary>
    ''' Creates a new user interface component.
    ''' </summary>
    ''' <param name="pConvertReportDocumentAction">Convert report document action.</param>
    Friend Sub New(ByVal pConvertReportDocumentAction As Persistency.Entities.ConvertContentAction)

      ' The Convert symbol and the entity go to the base first. It may be Nothing when the
      ' parameterless constructor is used.
      MyBase.New(QuabeTor.Server.Ui.Symbol.Convert, pConvertReportDocumentAction)

      ' Visual Basic runs the property initializers below after MyBase.New and before this call.
      ' So every control already exists when Initialize builds the pages.
      Initialize()

    End Sub

    ''' <summary>
    ''' Creates a new user interface component.
    ''' </summary>
    Friend Sub New()
      ' Delegates with no entity, so the sheet starts without an existing action.
      Me.New(Nothing)
    End Sub

#End Region 'Constructors

#Region "Methods"

    ''' <summary>
    ''' Initializes the user interface.
    ''' </summary>
    Protected Overrides Sub InitializeUi()

      MyBase.InitializeUi()

      ' Adds a General page holding one untitled group, and targets that group's component list.
      ' The controls below appear in the order they are added.
      With Pages.AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.ConvertContentActionSheet.GeneralPage.Title@]")).Components.AddItem(New QuabeTor.Server.Ui.Group).CastAs(Of QuabeTor.Server.Ui.Group).Components

        GeneralPage_ContentReferenceEditor.Width = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)

        ' Limits the sources the reference editor offers to external files and report documents.
        GeneralPage_ContentReferenceEditor.AvailableContentTypes = {Persistency.Entities.ContentReference.ContentReferenceContentType.ExternalFile, Persistency.Entities.ContentReference.ContentReferenceContentType.ReportDocument}

        .Add(GeneralPage_ContentReferenceEditor)
        .Add(GeneralPage_NewReportDocumentNameField)
        .Add(GeneralPage_NewReportDocumentTitleField)
        .Add(GeneralPage_TargetFileTypeField)

        ' Keeps the settings editor tied to the chosen target type. When nothing is selected, the
        ' editor gets FileType.Unknown.
        AddHandler GeneralPage_TargetFileTypeField.SelectionChanged, Sub()

                                                                       SettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor.FileType = GeneralPage_TargetFileTypeField.GetSelectedTag(Of Io.FileType)(Io.FileType.Unknown)

                                                                     End Sub

      End With

      ' Adds a second page whose titled group holds only the file type settings editor.
      Pages.AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.ConvertContentActionSheet.SettingsPage.Title@]")).Components.AddItem(New QuabeTor.Server.Ui.Group("[@ManagementService.Ui.ConvertContentActionSheet.SettingsPage.FileTypeSettingsGroup.Title@]")).CastAs(Of QuabeTor.Server.Ui.Group).Components.Add(SettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor)

      InitializeAppearancePage()
    End Sub

    ''' <summary>
    ''' Gets the window width.
    ''' </summary>
    ''' <returns>
    ''' The window width.
    ''' </returns>
    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(600)
    End Function

    ''' <summary>
    ''' Gets the window height.
    ''' </summary>
    ''' <returns>
    ''' The window height.
    ''' </returns>
    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
      ' The height is taller than the culture sheet's 280 because this sheet stacks four fields on
      ' its General page.
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(330)
    End Function

    ''' <summary>
    ''' Loads data required for editing the entity.
    ''' </summary>
    Protected Overrides Sub LoadSupportingData()

      MyBase.LoadSupportingData()

      ' Fills the target dropdown with eleven fixed output types, each item tagged with its
      ' FileType value. Any type left out here cannot be picked or saved through this sheet.
      GeneralPage_TargetFileTypeField.PopulateSelectedEnumValues(Io.FileType.AdobePdfDocument, Io.FileType.BmpImage, Io.FileType.CsvFile, Io.FileType.HtmlDocument, Io.FileType.JpegImage, Io.FileType.MicrosoftExcelMacroEnabledWorkbook, Io.FileType.MicrosoftExcelWorkbook, Io.FileType.MicrosoftPowerPointPresentation, Io.FileType.MicrosoftWordDocument, Io.FileType.PngImage, Io.FileType.XmlFile)

    End Sub

#Region "Entity"

    ''' <summary>
    ''' Loads the entity data into the user interface.
    ''' </summary>
    Protected Overrides Sub LoadEntityIntoUserInterface()

      MyBase.LoadEntityIntoUserInterface()

      ' The content reference and the file type settings are passed as whole entities to their
      ' sub-editors.
      GeneralPage_ContentReferenceEditor.SetEntity(Entity.ContentReference)

      GeneralPage_NewReportDocumentNameField.Text = Entity.NewReportDocumentName

      GeneralPage_NewReportDocumentTitleField.Expression = Entity.NewReportDocumentTitle

      ' Selects the dropdown item whose tag matches the stored target type.
      GeneralPage_TargetFileTypeField.SelectItemByTag(Entity.TargetFileType)

      SettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor.SetEntity(Entity.FileTypeSettings)

    End Sub

    ''' <summary>
    ''' Writes the entity data from the user interface.
    ''' </summary>
    Protected Overrides Sub WriteEntityFromUserInterface()

      MyBase.WriteEntityFromUserInterface()

      Entity.ContentReference = GeneralPage_ContentReferenceEditor.GetEntity()

      Entity.NewReportDocumentName = GeneralPage_NewReportDocumentNameField.Text

      Entity.NewReportDocumentTitle = GeneralPage_NewReportDocumentTitleField.Expression

      ' If no item is selected, AdobePdfDocument is saved. The change handler above uses Unknown
      ' as its fallback instead.
      Entity.TargetFileType = GeneralPage_TargetFileTypeField.GetSelectedTag(Of Io.FileType)(Io.FileType.AdobePdfDocument)

      Entity.FileTypeSettings = SettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor.GetEntity()

    End Sub

    ''' <summary>
    ''' Occurs after an entity has been saved.
    ''' </summary>
    ''' <param name="pOriginalEntity">Original entity before saving. Value is set to null if entity is new.</param>
    ''' <param name="pCurrentEntity">Current entity being saved.</param>
    Protected Overrides Sub AfterEntitySaved(pOriginalEntity As Persistency.Entities.ConvertContentAction, pCurrentEntity As Persistency.Entities.ConvertContentAction)

      ' Runs only for an existing action whose name changed; a new action has a null original.
      ' Visual Basic string <> treats Nothing and "" as equal, so that change does not trigger it.
      ' For example, renaming "Q1" to "Q2" calls UpdateReportDocumentNames("Q1", "Q2").
      If pOriginalEntity IsNot Nothing AndAlso pCurrentEntity.NewReportDocumentName <> pOriginalEntity.NewReportDocumentName Then

        ManagementServiceContext.GetCurrentActionHierarchy().UpdateReportDocumentNames(pOriginalEntity.NewReportDocumentName, pCurrentEntity.NewReportDocumentName)

      End If

    End Sub

#End Region 'Entity

#End Region 'Methods

#Region "Properties"

#Region "GeneralPage"

    ''' <summary>
    ''' Captures the current action hierarchy and parent action once, when the sheet is constructed.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ContentReferenceEditor As New Services.Management.Ui.ContentReferenceEditor(ManagementServiceContext.GetCurrentActionHierarchy(), ManagementServiceContext.GetCurrentParentAction())
    Private ReadOnly Property GeneralPage_NewReportDocumentNameField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.ConvertContentActionSheet.GeneralPage.NewReportDocumentNameField.Title@]")
    Private ReadOnly Property GeneralPage_NewReportDocumentTitleField As New QuabeTor.Server.Ui.ExpressionField("[@ManagementService.Ui.ConvertContentActionSheet.GeneralPage.NewReportDocumentTitleField.Title@]", QuabeTor.Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)
    ''' <summary>
    ''' Holds FileType tags, which are read back through GetSelectedTag.
    ''' </summary>
    Private ReadOnly Property GeneralPage_TargetFileTypeField As New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.ConvertContentActionSheet.GeneralPage.TargetFileTypeField.Title@]")

#End Region 'GeneralPage

#Region "SettingsPage"

    ''' <summary>
    ''' Shows settings for whichever FileType the target dropdown last assigned to it.
    ''' </summary>
    Private ReadOnly Property SettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor As New QuabeTor.Server.Ui.FileTypeSettingsEditor()

#End Region 'SettingsPage

#End Region 'Properties

  End Class

End Namespace
