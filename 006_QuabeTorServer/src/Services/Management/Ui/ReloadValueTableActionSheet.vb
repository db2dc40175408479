' Edits a ReloadValueTableAction by picking one ValueTable from a drop-down. LoadSupportingData
' fills the drop-down with the workspace's value tables. LoadEntityIntoUserInterface then selects
' the entry whose tag is the entity's table. WriteEntityFromUserInterface reads back the selected
' item's tag. Each override calls ActionSheet's version first.
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Management.Ui

  Friend Class ReloadValueTableActionSheet
    Inherits ActionSheet(Of ReloadValueTableAction)

    Private _GeneralPage_ValueTableField As DropDownField = New DropDownField("[@ManagementService.Ui.ReloadValueTableActionSheet.GeneralPage.ValueTableField.Title@]")
    Private ReadOnly Property GeneralPage_ValueTableField As DropDownField
      Get
        Return _GeneralPage_ValueTableField
      End Get
    End Property



    Friend Sub New(pReloadValueTableAction As ReloadValueTableAction)
      MyBase.New(Symbol.Table, pReloadValueTableAction)

      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      Dim lGeneralPage As SheetPage = Pages.AddItem(New SheetPage("[@ManagementService.Ui.ReloadValueTableActionSheet.GeneralPage.Title@]"))

      Dim lDummyGroup As Group = lGeneralPage.Components.AddItem(New Group()).CastAs(Of Group)()

      lDummyGroup.Components.Add(GeneralPage_ValueTableField)

      InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(280)
    End Function

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      ' Clearing first means that calling this method again does not list any table twice.
      GeneralPage_ValueTableField.Items.Clear()

      ' Tables are sorted by Name, so "Alpha" appears above "Beta" no matter what order
      ' GetValueTables returns them in.
      For Each lValueTable As ValueTable In WorkspaceContext.GetValueTables().OrderBy(Function(qValueTable) qValueTable.Name)
        ' Each item uses the table's Id as its key and Name as its label. It carries the
        ' ValueTable object itself as its tag, and the select and read methods below match on that
        ' tag.
        GeneralPage_ValueTableField.Items.Add(New DropDownInput.DropDownItem(lValueTable.Id.ToString(), lValueTable.Name, lValueTable))
      Next

      ' If at least one table exists, the first one is preselected; otherwise nothing is selected.
      GeneralPage_ValueTableField.SelectFirstOrNone()
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' Selection matches the item tags set in LoadSupportingData, so only tables from that list
      ' can be selected.
      GeneralPage_ValueTableField.SelectItemByTag(Entity.ValueTable)
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' Nothing is passed as the fallback value, so Entity.ValueTable becomes Nothing when no
      ' table is selected.
      Entity.ValueTable = GeneralPage_ValueTableField.GetSelectedTag(Of ValueTable)(Nothing)
    End Sub
  End Class

End Namespace
