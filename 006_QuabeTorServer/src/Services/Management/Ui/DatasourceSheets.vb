' Holds three management editor sheets. ReplaceDatasourceSheet offers every workspace datasource
' in two drop-downs and closes its window with the chosen pair as the result.
' FilterDynamicDatasourceFieldsActionSheet and MySqlDatabaseDatasourceSheet edit entities through
' base-class hooks: InitializeUi builds the fields, LoadSupportingData fills the lists,
' LoadEntityIntoUserInterface copies the entity into the fields and WriteEntityFromUserInterface
' copies it back. Each override calls its base first and then handles only its own fields.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.DropDownInput
Imports QuabeTor.Server.Ui.Sheet
Imports QuabeTor.Server.Ui.Window

Namespace Services.Management.Ui
  Friend Class ReplaceDatasourceSheet
    Inherits WindowSheet

    ''' <summary>
    ''' Both drop-downs get the same datasource list, and each item's tag is the Datasource object
    ''' itself, so a selection reads back as a Datasource.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ReplaceDatasourceField As New DropDownField("[@ManagementService.Ui.ReplaceDatasourceSheet.GeneralPage.ReplaceDatasourceField.Title@]")
    Private ReadOnly Property GeneralPage_ReplaceWithDatasourceField As New DropDownField("[@ManagementService.Ui.ReplaceDatasourceSheet.GeneralPage.ReplaceWithDatasourceField.Title@]")

    Friend Sub New()
      MyBase.New(Symbol.Datasource, "[@ManagementService.Ui.ReplaceDatasourceSheet.Title@]")

      ' AddItem returns the item it added, so one chain creates the page, puts a single Group on
      ' it, and yields that group's component list for the two fields.
      With Pages.AddItem(New SheetPage("[@ManagementService.Ui.ReplaceDatasourceSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(GeneralPage_ReplaceDatasourceField)
        .Add(GeneralPage_ReplaceWithDatasourceField)
      End With

      SelectedPage = Pages.First

      ' The Key strings set here are the values the click handler matches in its Select Case, so
      ' renaming a key means changing that handler too.
      HeaderButtons.Add(New Button(Symbol.Okay, "[@ManagementService.Ui.ReplaceDatasourceSheet.HeaderButton.Okay.Tooltip@]")) : HeaderButtons.Last.Key = "Okay"
      HeaderButtons.Add(New Button(Symbol.Cancel, "[@ManagementService.Ui.ReplaceDatasourceSheet.HeaderButton.Cancel.Tooltip@]")) : HeaderButtons.Last.Key = "Cancel"

      AddHandler HeaderButtonClicked, AddressOf ReplaceDatasourceSheet_HeaderButtonClicked

      ' The lists are filled once, in the constructor, so they show the datasources that exist
      ' when the sheet is built.
      LoadSupportingData()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function
    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(220)
    End Function

    Private Sub LoadSupportingData()
      ' Clearing first keeps a repeated call from adding every datasource twice.
      GeneralPage_ReplaceDatasourceField.Items.Clear()
      GeneralPage_ReplaceWithDatasourceField.Items.Clear()

      ' Datasources are ordered by name and added to both lists. Nothing stops the user from
      ' picking the same datasource in both fields.
      For Each lDatasource In WorkspaceContext.GetDatasources.OrderBy(Function(qDatasource) qDatasource.Name)
        GeneralPage_ReplaceDatasourceField.Items.Add(New DropDownItem(lDatasource.Id.ToString, lDatasource.Name, lDatasource))
        GeneralPage_ReplaceWithDatasourceField.Items.Add(New DropDownItem(lDatasource.Id.ToString, lDatasource.Name, lDatasource))
      Next
      ' Both fields start on the first name in sorted order. With datasources "Beta" and "Alpha",
      ' both show "Alpha".
      GeneralPage_ReplaceDatasourceField.SelectFirstOrNone()
      GeneralPage_ReplaceWithDatasourceField.SelectFirstOrNone()
    End Sub


    Private Sub ReplaceDatasourceSheet_HeaderButtonClicked(pSender As String)
      Select Case pSender
        ' The result data is a Tuple whose Item1 is the datasource to replace and whose Item2 is
        ' its replacement. The sheet itself changes nothing, so pHasDataBeenChanged is False and
        ' acting on the pair is left to the caller.
        Case "Okay" : Window.Close(New WindowResult(Window,
                                                    ,
                                                    New Tuple(Of Datasource, Datasource)(GeneralPage_ReplaceDatasourceField.GetSelectedTag(Of Datasource)(),
                                                                                          GeneralPage_ReplaceWithDatasourceField.GetSelectedTag(Of Datasource)()),
                                                    pHasDataBeenChanged:=False))
        ' Cancel closes with no result data and sets pHasBeenCancelled, which is how a caller
        ' tells it apart from Okay. Button keys other than these two are ignored.
        Case "Cancel" : Window.Close(New WindowResult(Window,
                                                      ,
                                                      ,
                                                      pHasDataBeenChanged:=False,
                                                      pHasBeenCancelled:=True))
      End Select
    End Sub

  End Class

  Friend Class FilterDynamicDatasourceFieldsActionSheet
    Inherits ActionSheet(Of FilterDynamicDatasourceFieldsAction)

    Private ReadOnly Property GeneralPage_TargetDatasourceField As New DropDownField("[@ManagementService.Ui.FilterDynamicDatasourceFieldsActionSheet.GeneralPage.TargetDatasourceField.Title@]")
    Private ReadOnly Property GeneralPage_SourceDatasourceField As New DropDownField("[@ManagementService.Ui.FilterDynamicDatasourceFieldsActionSheet.GeneralPage.SourceDatasourceField.Title@]")
    ''' <summary>
    ''' These two field-name lists are filled from the selected source datasource's cached field
    ''' names, never from the target datasource.
    ''' </summary>
    Private ReadOnly Property GeneralPage_FieldNamesFieldNameField As New DropDownField("[@ManagementService.Ui.FilterDynamicDatasourceFieldsActionSheet.GeneralPage.FieldNamesFieldNameField.Title@]")
    Private ReadOnly Property GeneralPage_ValuesFieldNameField As New DropDownField("[@ManagementService.Ui.FilterDynamicDatasourceFieldsActionSheet.GeneralPage.ValuesFieldNameField.Title@]")
    Private ReadOnly Property GeneralPage_InvertFilterField As New CheckboxField("[@ManagementService.Ui.FilterDynamicDatasourceFieldsActionSheet.GeneralPage.InvertFilterField.Title@]")
    Private ReadOnly Property GeneralPage_PerformMatchFilterField As New CheckboxField("[@ManagementService.Ui.FilterDynamicDatasourceFieldsActionSheet.GeneralPage.PerformMatchFilterField.Title@]")
    Private ReadOnly Property GeneralPage_IsOptionalField As New CheckboxField("[@ManagementService.Ui.FilterDynamicDatasourceFieldsActionSheet.GeneralPage.IsOptionalField.Title@]")

    Friend Sub New(pFilterDynamicDatasourceFieldsAction As FilterDynamicDatasourceFieldsAction)
      MyBase.New(Symbol.Filter, pFilterDynamicDatasourceFieldsAction)

      Initialize()
    End Sub
    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      With Pages.AddItem(New SheetPage("[@ManagementService.Ui.FilterDatasourceFieldActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(GeneralPage_TargetDatasourceField)
        .Add(GeneralPage_SourceDatasourceField)
        ' Every time the source datasource changes, this handler rebuilds both field-name lists.
        AddHandler GeneralPage_SourceDatasourceField.SelectionChanged,
          Sub()
            ' The current selections are saved before the lists are cleared, so they can be
            ' selected again after the rebuild. For example, if "Country" was chosen and the new
            ' source also has "Country", it stays chosen.
            Dim lSelectedIncludeMergeEntriesFieldNameItem = GeneralPage_FieldNamesFieldNameField.GetSelectedTag(Of Object)()
            Dim lSelectedValuesFieldNameItem = GeneralPage_ValuesFieldNameField.GetSelectedTag(Of Object)()

            GeneralPage_FieldNamesFieldNameField.Items.Clear()
            GeneralPage_ValuesFieldNameField.Items.Clear()
            ' If no source is selected, both field-name lists stay empty.
            If GeneralPage_SourceDatasourceField.GetSelectedTag(Of Datasource)() IsNot Nothing Then
              ' The names are sorted alphabetically, and each item uses the field name as its
              ' value, text and tag.
              For Each lFieldName In GeneralPage_SourceDatasourceField.GetSelectedTag(Of Datasource)().GetOrCreateCache.FieldNames.Select(Function(qFieldName) qFieldName).OrderBy(Function(qFieldName) qFieldName)
                GeneralPage_FieldNamesFieldNameField.Items.Add(New DropDownItem(lFieldName, lFieldName, lFieldName))
                GeneralPage_ValuesFieldNameField.Items.Add(New DropDownItem(lFieldName, lFieldName, lFieldName))
              Next
              GeneralPage_FieldNamesFieldNameField.SelectItemByTag(lSelectedIncludeMergeEntriesFieldNameItem)
              GeneralPage_ValuesFieldNameField.SelectItemByTag(lSelectedValuesFieldNameItem)
            End If
          End Sub
        .Add(GeneralPage_FieldNamesFieldNameField)
        .Add(GeneralPage_ValuesFieldNameField)
        .Add(GeneralPage_InvertFilterField)
        .Add(GeneralPage_PerformMatchFilterField)
        .Add(GeneralPage_IsOptionalField)
      End With

      ' The appearance page is added after the General page, so General stays first in page order.
      InitializeAppearancePage()
    End Sub
    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(775)
    End Function
    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(375)
    End Function

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      GeneralPage_TargetDatasourceField.Items.Clear()
      GeneralPage_SourceDatasourceField.Items.Clear()

      For Each lDatasource In WorkspaceContext.GetDatasources.OrderBy(Function(qDatasource) qDatasource.Name)
        ' Only datasources with the Filterable feature are offered, in both the target list and
        ' the source list.
        If lDatasource.HasFeatures(DatasourceFeature.Filterable) Then
          GeneralPage_TargetDatasourceField.Items.Add(New DropDownItem(lDatasource.Id.ToString, lDatasource.Name, lDatasource))
          GeneralPage_SourceDatasourceField.Items.Add(New DropDownItem(lDatasource.Id.ToString, lDatasource.Name, lDatasource))
        End If
      Next
      GeneralPage_TargetDatasourceField.SelectFirstOrNone()
      GeneralPage_SourceDatasourceField.SelectFirstOrNone()
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      GeneralPage_TargetDatasourceField.SelectItemByTag(Entity.TargetDatasource)
      ' Keep the source selection before the two field-name selections, because the field-name
      ' lists are filled only by the source's SelectionChanged handler.
      GeneralPage_SourceDatasourceField.SelectItemByTag(Entity.SourceDatasource)
      GeneralPage_FieldNamesFieldNameField.SelectItemByTag(Entity.FieldNamesFieldName)
      GeneralPage_ValuesFieldNameField.SelectItemByTag(Entity.ValuesFieldName)
      GeneralPage_InvertFilterField.Checked = Entity.InvertFilter
      GeneralPage_PerformMatchFilterField.Checked = Entity.PerformMatchFilter
      GeneralPage_IsOptionalField.Checked = Entity.IsOptional
    End Sub
    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' Both datasource fields are written back as the Datasource objects stored as the items'
      ' tags.
      Entity.TargetDatasource = GeneralPage_TargetDatasourceField.GetSelectedTag(Of Datasource)()
      Entity.SourceDatasource = GeneralPage_SourceDatasourceField.GetSelectedTag(Of Datasource)()
      ' Field names are read with an empty-string argument, unlike the datasource fields above,
      ' which are read without one.
      Entity.FieldNamesFieldName = GeneralPage_FieldNamesFieldNameField.GetSelectedTag(Of String)("")
      Entity.ValuesFieldName = GeneralPage_ValuesFieldNameField.GetSelectedTag(Of String)("")
      Entity.InvertFilter = GeneralPage_InvertFilterField.Checked
      Entity.PerformMatchFilter = GeneralPage_PerformMatchFilterField.Checked
      Entity.IsOptional = GeneralPage_IsOptionalField.Checked
    End Sub

  End Class

  ''' <summary>
  ''' Edits a MySqlDatabaseDatasource. It reuses the general page built by DatasourceSheet and adds
  ''' a connection configuration editor to it.
  ''' </summary>
  Friend Class MySqlDatabaseDatasourceSheet
    Inherits DatasourceSheet(Of MySqlDatabaseDatasource)

    Private ReadOnly Property GeneralPage_ConnectionConfigurationEditor As New MySqlDatabaseConnectionConfigurationEditor

    Friend Sub New(pDatasource As MySqlDatabaseDatasource)
      MyBase.New(pDatasource)

      Initialize()
    End Sub
    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      ' This assumes the base InitializeUi has created at least one page and that the first page's
      ' last component is a Group. The editor is appended to that group, and the cast fails if the
      ' base layout changes.
      Pages.First.Components.Last.CastAs(Of Group).Components.Add(GeneralPage_ConnectionConfigurationEditor)
    End Sub
    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(700)
    End Function
    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(490)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' The entity's ConnectionConfiguration is handed to the editor, which displays it.
      GeneralPage_ConnectionConfigurationEditor.SetEntity(Entity.ConnectionConfiguration)
    End Sub
    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' The configuration is read back from the editor with GetEntity and assigned to the entity,
      ' replacing the previous value.
      Entity.ConnectionConfiguration = GeneralPage_ConnectionConfigurationEditor.GetEntity()
    End Sub

  End Class
End Namespace
