' Provides the dialog sheet for editing a create-report-document action: a document name plus one
' of three kinds of specification, chosen in a mode drop-down. LoadSupportingData fills that
' drop-down with items tagged by specification type. LoadEntityIntoUserInterface selects the mode
' and hands the action's specification to the matching editor. WriteEntityFromUserInterface reads
' the specification back from whichever editor the selected mode names. UpdateUserInterface runs
' after the UI is built and again on every mode change; it shows one editor, hides the rest and
' attaches the shared parameter-values and file-type-settings editors to the shown one.
' AfterEntitySaved passes a rename on to the current action hierarchy.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Collections

Namespace Services.Management.Ui

  ''' <summary>
  ''' Every control is created once, in its property initializer, and reused for the lifetime of the
  ''' sheet. Only the content and visibility of these controls change with the selected mode.
  ''' </summary>
  Friend Class CreateReportDocumentActionSheet
    Inherits ActionSheet(Of CreateReportDocumentAction)

#Region "CONTROLS"
#Region "GENERAL PAGE"

#Region "GENERAL DATA GROUP"
    ''' <summary>
    ''' This group's height is reset in UpdateUserInterface for each mode, so the value set during
    ''' construction is only a starting point.
    ''' </summary>
    Private ReadOnly Property GeneralPage_GeneralDataGroup As Group = New Group("[@ManagementService.Ui.CreateReportDocumentActionSheet.GeneralPage.GeneralDataGroup.Title@]")

    Private ReadOnly Property GeneralPage_GeneralDataGroup_ReportDocumentNameField As TextField = New TextField("[@ManagementService.Ui.CreateReportDocumentActionSheet.GeneralPage.GeneralDataGroup.ReportDocumentNameField.Title@]")

    Private ReadOnly Property GeneralPage_GeneralDataGroup_ModeField As DropDownField = New DropDownField("[@ManagementService.Ui.CreateReportDocumentActionSheet.GeneralPage.GeneralDataGroup.ModeField.Title@]")

    ''' <summary>
    ''' The three specification editors all sit in the same group. UpdateUserInterface keeps exactly
    ''' one of them visible for the selected mode, and keeps the others hidden.
    ''' </summary>
    Private ReadOnly Property GeneralPage_GeneralDataGroup_FromReportSpecificationEditor As CreateReportDocumentFromReportSpecificationEditor = New CreateReportDocumentFromReportSpecificationEditor()
    Private ReadOnly Property GeneralPage_GeneralDataGroup_FromDatasourceObjectSpecificationEditor As CreateReportDocumentFromDatasourceObjectSpecificationEditor = New CreateReportDocumentFromDatasourceObjectSpecificationEditor(True)
    Private ReadOnly Property GeneralPage_GeneralDataGroup_FromDatasourceObjectTableDumpSpecificationEditor As CreateReportDocumentFromDatasourceObjectTableDumpSpecificationEditor = New CreateReportDocumentFromDatasourceObjectTableDumpSpecificationEditor(True)

#End Region

#Region "PARAMETER VALUES GROUP"
    Private ReadOnly Property GeneralPage_ParameterValuesGroup As Group = New Group("[@ManagementService.Ui.CreateReportDocumentActionSheet.GeneralPage.ParameterValuesGroup.Title@]")
    ''' <summary>
    ''' Only the report-specification editor is ever given this editor, in UpdateUserInterface. Its
    ''' group is hidden in the other two modes.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ParameterValuesGroup_ParameterValuesEditor As ParameterValuesEditor = New ParameterValuesEditor()
#End Region

#End Region

#Region "SETTINGS PAGE"
    ''' <summary>
    ''' One file-type-settings editor on the settings page is shared by all three specification
    ''' editors. UpdateUserInterface attaches it to whichever editor is active and detaches it from
    ''' the others.
    ''' </summary>
    Private ReadOnly Property SettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor As FileTypeSettingsEditor = New FileTypeSettingsEditor()
#End Region
#End Region

#Region "CONSTRUCTORS"
    ''' <summary>
    ''' Passes the report symbol and the action to the base sheet, then calls Initialize to set the
    ''' sheet up.
    ''' </summary>
    Friend Sub New(ByVal pCreateReportDocumentAction As CreateReportDocumentAction)
      MyBase.New(Symbol.Report, pCreateReportDocumentAction)

      Initialize()
    End Sub
    ''' <summary>
    ''' Delegates to the main constructor with Nothing for the action.
    ''' </summary>
    Friend Sub New()
      Me.New(Nothing)
    End Sub
#End Region

#Region "METHODS"

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      'general page
      With Me.Pages.AddItem(New SheetPage("[@ManagementService.Ui.CreateReportDocumentActionSheet.GeneralPage.Title@]")).Components
        'general data group
        With .AddItem(Me.GeneralPage_GeneralDataGroup).CastAs(Of Group)()
          ' The height of 340 is temporary. The call to UpdateUserInterface at the end of
          ' InitializeUi replaces it with the value for the selected mode: 205, 100% or 240.
          .Height = ComponentLength.FromAbsolute(340)
          With .Components
            .Add(Me.GeneralPage_GeneralDataGroup_ReportDocumentNameField)
            .Add(Me.GeneralPage_GeneralDataGroup_ModeField)
            ' Each change of the mode selection reruns UpdateUserInterface. This swaps the visible
            ' editor and rewires the shared editors.
            AddHandler Me.GeneralPage_GeneralDataGroup_ModeField.SelectionChanged, AddressOf Me.UpdateUserInterface
            .Add(Me.GeneralPage_GeneralDataGroup_FromReportSpecificationEditor)
            .Add(Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectSpecificationEditor)
            .Add(Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectTableDumpSpecificationEditor)
          End With
        End With

        'parameters group
        With .AddItem(Me.GeneralPage_ParameterValuesGroup).CastAs(Of Group)
          ' In report mode the data group is fixed at 205. This group and its editor then take the
          ' percentage-sized space left on the page.
          .Height = ComponentLength.FromPercentage(100)
          With .Components
            With Me.GeneralPage_ParameterValuesGroup_ParameterValuesEditor
              .Height = ComponentLength.FromPercentage(100)
              .Width = ComponentLength.FromPercentage(100)
            End With
            .Add(Me.GeneralPage_ParameterValuesGroup_ParameterValuesEditor)
          End With
        End With
      End With

      'settings page
      With Me.Pages.AddItem(New SheetPage("[@ManagementService.Ui.CreateReportDocumentActionSheet.SettingsPage.Title@]")).Components
        'file type settings group
        With .AddItem(New Group("[@ManagementService.Ui.CreateReportDocumentActionSheet.SettingsPage.FileTypeSettingsGroup.Title@]")).CastAs(Of Group)
          ' The shared file-type-settings editor is placed here once. The specification editors
          ' only receive a reference to it.
          .Components.Add(Me.SettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor)
        End With
      End With

      'appearance page
      Me.InitializeAppearancePage()

      'update ui
      Me.UpdateUserInterface()
    End Sub

    ''' <summary>
    ''' The window has a fixed size of 775 by 650 for this sheet.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(775)
    End Function
    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(650)
    End Function

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      ' The list is cleared first, so repeated loads do not produce duplicate modes.
      With Me.GeneralPage_GeneralDataGroup_ModeField.Items
        .Clear()
        ' Each item is tagged with the specification's Type. SelectItemByTag and GetSelectedTag
        ' compare against this tag, which ties each mode to its editor in the Select Case blocks
        ' below.
        .Add(New DropDownInput.DropDownItem(NameOf(CreateReportDocumentFromReportSpecification), ServiceRequestContext.LanguageDictionary.Localize("[@ManagementService.Ui.CreateReportDocumentActionSheet.GeneralPage.GeneralDataGroup.ModeField.Item.CreateReportDocumentFromReportSpecification@]"), GetType(CreateReportDocumentFromReportSpecification)))
        .Add(New DropDownInput.DropDownItem(NameOf(CreateReportDocumentFromDatasourceObjectSpecification), ServiceRequestContext.LanguageDictionary.Localize("[@ManagementService.Ui.CreateReportDocumentActionSheet.GeneralPage.GeneralDataGroup.ModeField.Item.CreateReportDocumentFromDatasourceObjectSpecification@]"), GetType(CreateReportDocumentFromDatasourceObjectSpecification)))
        .Add(New DropDownInput.DropDownItem(NameOf(CreateReportDocumentFromDatasourceObjectTableDumpSpecification), ServiceRequestContext.LanguageDictionary.Localize("[@ManagementService.Ui.CreateReportDocumentActionSheet.GeneralPage.GeneralDataGroup.ModeField.Item.CreateReportDocumentFromDatasourceObjectTableDumpSpecification@]"), GetType(CreateReportDocumentFromDatasourceObjectTableDumpSpecification)))
      End With
      ' The first item, report specification, becomes the default mode. It is used when no entity
      ' selects a different one.
      Me.GeneralPage_GeneralDataGroup_ModeField.SelectFirstOrNone()
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      Me.GeneralPage_GeneralDataGroup_ReportDocumentNameField.Text = Me.Entity.ReportDocumentName

      ' Selecting by tag relies on the items added in LoadSupportingData. GetType requires
      ' Specification to be set, because calling it on Nothing raises a NullReferenceException.
      Me.GeneralPage_GeneralDataGroup_ModeField.SelectItemByTag(Me.Entity.Specification.GetType())

      ' Select Case on a Type compares types exactly, so only a specification whose runtime type
      ' is one of these three reaches an editor. A subclass would match no case.
      Select Case Me.Entity.Specification.GetType()
        Case GetType(CreateReportDocumentFromReportSpecification) : Me.GeneralPage_GeneralDataGroup_FromReportSpecificationEditor.Entity = DirectCast(Me.Entity.Specification, CreateReportDocumentFromReportSpecification)
        Case GetType(CreateReportDocumentFromDatasourceObjectSpecification) : Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectSpecificationEditor.Entity = DirectCast(Me.Entity.Specification, CreateReportDocumentFromDatasourceObjectSpecification)
        Case GetType(CreateReportDocumentFromDatasourceObjectTableDumpSpecification) : Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectTableDumpSpecificationEditor.Entity = DirectCast(Me.Entity.Specification, CreateReportDocumentFromDatasourceObjectTableDumpSpecification)
      End Select
    End Sub
    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      Me.Entity.ReportDocumentName = Me.GeneralPage_GeneralDataGroup_ReportDocumentNameField.Text

      ' If nothing is selected, the default Nothing matches no case. Specification then keeps its
      ' previous value, and only the name is written.
      Select Case Me.GeneralPage_GeneralDataGroup_ModeField.GetSelectedTag(Of Type)(Nothing)
        Case GetType(CreateReportDocumentFromReportSpecification)
          ' GetEntity is taken from the editor for the selected mode only. The hidden editors may
          ' still hold data from earlier mode switches, but it is not written.
          Me.Entity.Specification = Me.GeneralPage_GeneralDataGroup_FromReportSpecificationEditor.GetEntity()
        Case GetType(CreateReportDocumentFromDatasourceObjectSpecification)
          Me.Entity.Specification = Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectSpecificationEditor.GetEntity()
        Case GetType(CreateReportDocumentFromDatasourceObjectTableDumpSpecification)
          Me.Entity.Specification = Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectTableDumpSpecificationEditor.GetEntity()
      End Select
    End Sub

    Protected Overrides Sub AfterEntitySaved(ByVal pOriginalEntity As CreateReportDocumentAction, ByVal pCurrentEntity As CreateReportDocumentAction)
      ' The hierarchy is updated only when editing an existing action whose name actually changed.
      ' For example, renaming "A" to "B" calls UpdateReportDocumentNames("A", "B"). For a new
      ' action, the original entity is Nothing, so no update is made.
      If (Not pOriginalEntity Is Nothing) AndAlso (Not pCurrentEntity.ReportDocumentName = pOriginalEntity.ReportDocumentName) Then ManagementServiceContext.GetCurrentActionHierarchy().UpdateReportDocumentNames(pOriginalEntity.ReportDocumentName, pCurrentEntity.ReportDocumentName)
    End Sub

    Protected Overrides Sub UpdateUserInterface()
      MyBase.UpdateUserInterface()

      'reset file type settings
      Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectSpecificationEditor.FileTypeSettingsEditor = Nothing
      ' The shared editors are unbound first, so a mode switch never leaves them attached to an
      ' editor that is about to be hidden. The matching case below then rebinds them to the editor
      ' that is shown.
      Me.GeneralPage_GeneralDataGroup_FromReportSpecificationEditor.FileTypeSettingsEditor = Nothing

      'reset parameter values
      Me.GeneralPage_GeneralDataGroup_FromReportSpecificationEditor.ParameterValuesEditor = Nothing

      'update ui for selected mode
      Select Case Me.GeneralPage_GeneralDataGroup_ModeField.GetSelectedTag(Of Type)(Nothing)
        ' Report mode is the only mode that uses parameter values. It shows the parameter group
        ' and shrinks the data group to make room for it.
        Case GetType(CreateReportDocumentFromReportSpecification)
          Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectSpecificationEditor.Visible = False
          Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectSpecificationEditor.FileTypeSettingsEditor = Nothing
          Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectTableDumpSpecificationEditor.Visible = False
          Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectTableDumpSpecificationEditor.FileTypeSettingsEditor = Nothing

          Me.GeneralPage_GeneralDataGroup_FromReportSpecificationEditor.FileTypeSettingsEditor = Me.SettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor
          Me.GeneralPage_GeneralDataGroup_FromReportSpecificationEditor.ParameterValuesEditor = Me.GeneralPage_ParameterValuesGroup_ParameterValuesEditor

          Me.GeneralPage_ParameterValuesGroup.Visible = True
          ' A height of 205 leaves the rest of the page to the parameter-values group below.
          Me.GeneralPage_GeneralDataGroup.Height = ComponentLength.FromAbsolute(205)
          With Me.GeneralPage_GeneralDataGroup_FromReportSpecificationEditor
            ' The editor's current entity is cloned and assigned back after the shared editors are
            ' attached. This makes the Entity setter run again with the new bindings in place,
            ' while keeping the values already in the form.
            .Entity = .GetEntity().GetClone()
            .Visible = True
          End With
        Case GetType(CreateReportDocumentFromDatasourceObjectSpecification)
          Me.GeneralPage_GeneralDataGroup_FromReportSpecificationEditor.Visible = False
          Me.GeneralPage_GeneralDataGroup_FromReportSpecificationEditor.FileTypeSettingsEditor = Nothing
          Me.GeneralPage_GeneralDataGroup_FromReportSpecificationEditor.ParameterValuesEditor = Nothing

          Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectSpecificationEditor.FileTypeSettingsEditor = Me.SettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor

          Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectTableDumpSpecificationEditor.Visible = False
          Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectTableDumpSpecificationEditor.FileTypeSettingsEditor = Nothing

          Me.GeneralPage_ParameterValuesGroup.Visible = False
          ' With the parameter group hidden, the data group can fill the whole page.
          Me.GeneralPage_GeneralDataGroup.Height = ComponentLength.FromPercentage(100)
          With Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectSpecificationEditor
            ' The same clone and reassign step is used here, so the editor reloads with the
            ' file-type-settings editor now attached.
            .Entity = .GetEntity().GetClone()
            .Visible = True
          End With
        Case GetType(CreateReportDocumentFromDatasourceObjectTableDumpSpecification)
          Me.GeneralPage_GeneralDataGroup_FromReportSpecificationEditor.Visible = False
          Me.GeneralPage_GeneralDataGroup_FromReportSpecificationEditor.FileTypeSettingsEditor = Nothing
          Me.GeneralPage_GeneralDataGroup_FromReportSpecificationEditor.ParameterValuesEditor = Nothing
          Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectSpecificationEditor.Visible = False
          Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectSpecificationEditor.FileTypeSettingsEditor = Nothing

          Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectTableDumpSpecificationEditor.FileTypeSettingsEditor = Me.SettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor

          Me.GeneralPage_ParameterValuesGroup.Visible = False
          ' The table-dump editor gets a fixed height of 240 and no parameter group.
          Me.GeneralPage_GeneralDataGroup.Height = ComponentLength.FromAbsolute(240)
          With Me.GeneralPage_GeneralDataGroup_FromDatasourceObjectTableDumpSpecificationEditor
            ' The clone and reassign step is repeated for the table-dump editor after the shared
            ' settings editor is attached to it.
            .Entity = .GetEntity().GetClone()
            .Visible = True
          End With
      End Select
    End Sub
#End Region
  End Class

End Namespace
