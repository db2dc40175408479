' Edits a cycle-action entity on a general page of fields that map onto the entity's properties,
' followed by an appearance page. The source drop-down decides which fields are shown and which
' entity properties are written. A datasource-field source uses the datasource field, the selector
' and the auto-filter checkbox, while an expression source uses the values expression. The
' drop-downs are filled from enums in LoadSupportingData, selected by tag when the entity is
' loaded, and read back by tag with fallback defaults when it is written. After a save that
' renames the cycle value, the old and new names are passed to the current action hierarchy.
Namespace Services.Management.Ui
  Friend Class CycleActionSheet
    Inherits ActionSheet(Of Persistency.Entities.CycleAction)

    ''' <summary>
    ''' Each field is built once per sheet instance by its property initializer; VB runs these
    ''' initializers only after MyBase.New returns.
    ''' </summary>
    Private ReadOnly Property GeneralPage_SourceField As QuabeTor.Server.Ui.DropDownField = New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.CycleActionSheet.GeneralPage.SourceField.Title@]")
    Private ReadOnly Property GeneralPage_DatasourceFieldField As QuabeTor.Server.Ui.DatasourceFieldField = New QuabeTor.Server.Ui.DatasourceFieldField("[@ManagementService.Ui.CycleActionSheet.GeneralPage.DatasourceFieldField.Title@]", New Persistency.Entities.DatasourceFeature() {})
    Private ReadOnly Property GeneralPage_SelectorField As QuabeTor.Server.Ui.DropDownField = New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.CycleActionSheet.GeneralPage.SelectorField.Title@]")
    Private ReadOnly Property GeneralPage_AutomaticallyFilterToCycleValueField As QuabeTor.Server.Ui.CheckboxField = New QuabeTor.Server.Ui.CheckboxField("[@ManagementService.Ui.CycleActionSheet.GeneralPage.AutomaticallyFilterToCycleValueField.Title@]")
    Private ReadOnly Property GeneralPage_ValuesField As QuabeTor.Server.Ui.ExpressionField = New QuabeTor.Server.Ui.ExpressionField("[@ManagementService.Ui.CycleActionSheet.GeneralPage.ValuesField.Title@]", QuabeTor.Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)
    Private ReadOnly Property GeneralPage_SortOrderField As QuabeTor.Server.Ui.DropDownField = New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.CycleActionSheet.GeneralPage.SortOrderField.Title@]")
    Private ReadOnly Property GeneralPage_ValueNameField As QuabeTor.Server.Ui.TextField = New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.CycleActionSheet.GeneralPage.ValueNameField.Title@]")
    Private ReadOnly Property GeneralPage_ExceptionBehaviorField As QuabeTor.Server.Ui.DropDownField = New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.CycleActionSheet.GeneralPage.ExceptionBehaviorField.Title@]")

    Friend Sub New(pCycleAction As Persistency.Entities.CycleAction)
      MyBase.New(QuabeTor.Server.Ui.Symbol.Cycle, pCycleAction)
      ' Initialize is called here, after the base constructor, because before this point the
      ' property initializers above have not run and every field would still be Nothing.
      Me.Initialize()
    End Sub

    Friend Sub New()
      ' Chains to the main constructor with no cycle action, so the same symbol and initialization
      ' apply.
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      ' Adds the general page, places one group on it, and takes that group's component
      ' collection, so the fields below appear in the order they are added.
      With Me.Pages.AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.CycleActionSheet.GeneralPage.Title@]")).Components.AddItem(New QuabeTor.Server.Ui.Group).CastAs(Of QuabeTor.Server.Ui.Group).Components
        .Add(Me.GeneralPage_SourceField)
        ' Only the four source-dependent fields are toggled; sort order, value name and exception
        ' behavior stay visible for both sources.
        AddHandler Me.GeneralPage_SourceField.SelectionChanged,
          Sub()
            ' With nothing selected the tag falls back to DatasourceField, the same default
            ' WriteEntityFromUserInterface uses. For example, picking Expression hides the
            ' datasource field, the selector and the checkbox, and shows only the values
            ' expression.
            Select Case Me.GeneralPage_SourceField.GetSelectedTag(Of Persistency.Entities.CycleAction.CycleActionSource)(Persistency.Entities.CycleAction.CycleActionSource.DatasourceField)
              Case Persistency.Entities.CycleAction.CycleActionSource.DatasourceField
                Me.GeneralPage_DatasourceFieldField.Visible = True
                Me.GeneralPage_SelectorField.Visible = True
                Me.GeneralPage_AutomaticallyFilterToCycleValueField.Visible = True
                Me.GeneralPage_ValuesField.Visible = False
              Case Persistency.Entities.CycleAction.CycleActionSource.Expression
                Me.GeneralPage_DatasourceFieldField.Visible = False
                Me.GeneralPage_SelectorField.Visible = False
                Me.GeneralPage_AutomaticallyFilterToCycleValueField.Visible = False
                Me.GeneralPage_ValuesField.Visible = True
            End Select
          End Sub
        .Add(Me.GeneralPage_DatasourceFieldField)
        .Add(Me.GeneralPage_SelectorField)
        .Add(Me.GeneralPage_AutomaticallyFilterToCycleValueField)
        .Add(Me.GeneralPage_ValuesField)
        .Add(Me.GeneralPage_SortOrderField)
        .Add(Me.GeneralPage_ValueNameField)
        .Add(Me.GeneralPage_ExceptionBehaviorField)
      End With

      ' Called after the general page is built, so the appearance page comes second.
      Me.InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
      ' Fixed window size of 700 by 395.
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(700)
    End Function
    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(395)
    End Function

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      ' Item tags are the enum values, which SelectItemByTag and GetSelectedTag rely on. The
      ' drop-downs therefore need to be filled before the entity is loaded into them.
      Me.GeneralPage_SourceField.PopulateEnumValues(Of Persistency.Entities.CycleAction.CycleActionSource)()
      Me.GeneralPage_SelectorField.PopulateEnumValues(Of Connectors.DatasourceFieldValueSelector)()
      Me.GeneralPage_SortOrderField.PopulateEnumValues(Of Data.SortOrder)()
      Me.GeneralPage_ExceptionBehaviorField.PopulateEnumValues(Of Persistency.Entities.CycleAction.CycleActionExceptionBehavior)()
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' Every field is filled whatever the source, so switching the source in the form still shows
      ' the stored values of the hidden group.
      Me.GeneralPage_SourceField.SelectItemByTag(Me.Entity.Source)
      Me.GeneralPage_DatasourceFieldField.Value = Me.Entity.DatasourceField
      Me.GeneralPage_SelectorField.SelectItemByTag(Me.Entity.Selector)
      Me.GeneralPage_AutomaticallyFilterToCycleValueField.Checked = Me.Entity.AutomaticallyFilterToCycleValue
      Me.GeneralPage_ValuesField.Expression = Me.Entity.Values
      Me.GeneralPage_SortOrderField.SelectItemByTag(Me.Entity.SortOrder)
      Me.GeneralPage_ValueNameField.Text = Me.Entity.ValueName
      Me.GeneralPage_ExceptionBehaviorField.SelectItemByTag(Me.Entity.ExceptionBehavior)
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' Source is read first because it picks which branch of properties below is written.
      Me.Entity.Source = Me.GeneralPage_SourceField.GetSelectedTag(Of Persistency.Entities.CycleAction.CycleActionSource)(Persistency.Entities.CycleAction.CycleActionSource.DatasourceField)
      Select Case Me.Entity.Source
        Case Persistency.Entities.CycleAction.CycleActionSource.DatasourceField
          Me.Entity.DatasourceField = Me.GeneralPage_DatasourceFieldField.Value
          Me.Entity.Selector = Me.GeneralPage_SelectorField.GetSelectedTag(Of Connectors.DatasourceFieldValueSelector)(Connectors.DatasourceFieldValueSelector.All)
          Me.Entity.AutomaticallyFilterToCycleValue = Me.GeneralPage_AutomaticallyFilterToCycleValueField.Checked
          ' Clears any expression left from an earlier expression source, so the entity keeps only
          ' the data of its current source.
          Me.Entity.Values = Nothing
        Case Persistency.Entities.CycleAction.CycleActionSource.Expression
          ' The datasource field is cleared and auto-filtering is forced off. The selector is
          ' still read from its drop-down, even though that drop-down is hidden for this source.
          Me.Entity.DatasourceField = Nothing
          Me.Entity.Selector = Me.GeneralPage_SelectorField.GetSelectedTag(Of Connectors.DatasourceFieldValueSelector)(Connectors.DatasourceFieldValueSelector.All)
          Me.Entity.AutomaticallyFilterToCycleValue = False
          Me.Entity.Values = Me.GeneralPage_ValuesField.Expression
      End Select
      ' When nothing is selected, the fallback defaults are None for the sort order and
      ' DoNotHandle for the exception behavior.
      Me.Entity.SortOrder = Me.GeneralPage_SortOrderField.GetSelectedTag(Of Data.SortOrder)(Data.SortOrder.None)
      Me.Entity.ValueName = Me.GeneralPage_ValueNameField.Text
      Me.Entity.ExceptionBehavior = Me.GeneralPage_ExceptionBehaviorField.GetSelectedTag(Of Persistency.Entities.CycleAction.CycleActionExceptionBehavior)(Persistency.Entities.CycleAction.CycleActionExceptionBehavior.DoNotHandle)
    End Sub

    Protected Overrides Sub AfterEntitySaved(pOriginalEntity As Persistency.Entities.CycleAction, pCurrentEntity As Persistency.Entities.CycleAction)
      ' Runs only when an existing action was edited and its value name changed. For example,
      ' renaming "i" to "row" passes ("i", "row") to UpdateCycleValueNames; a new action, whose
      ' original is Nothing, skips this step.
      If pOriginalEntity IsNot Nothing AndAlso pCurrentEntity.ValueName <> pOriginalEntity.ValueName Then
        ManagementServiceContext.GetCurrentActionHierarchy.UpdateCycleValueNames(pOriginalEntity.ValueName, pCurrentEntity.ValueName)
      End If
    End Sub

  End Class
End Namespace
