' Lists every global module in a table sorted by name, with edit and delete button cells on each
' row and a create button below it. It fills that table through its ReloadEntitiesTable override
' and describes the columns and buttons through CreateTableColumns and CreateButtons. The
' constructor passes the shared entity window manager to the base EntityListSheet and then fills
' the table once. Each reload queries the repository again.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class GlobalModulesSheet
    Inherits EntityListSheet(Of GlobalModule)

#Region "Construction"

    Friend Sub New()
      MyBase.New(Symbol.CodeModule, "[@ManagementService.Ui.GlobalModulesSheet.Title@]", ManagementService.EntityWindowManager)

      ' Fills the rows at construction so the sheet opens with the current modules.
      Me.ReloadEntitiesTable()
    End Sub

#End Region

#Region "Create user interface"

    ''' <summary>
    ''' Has a name column that takes the full remaining width and two 20-unit columns for the edit
    ''' and delete buttons; their order must match the cells added in ReloadEntitiesTable.
    ''' </summary>
    Protected Overrides Function CreateTableColumns() As IEnumerable(Of Table.TableColumn)
      Return New Table.TableColumn() _
          {New Table.TableColumn("[@ManagementService.Ui.GlobalModulesSheet.ListPage.GlobalModulesTable.NameColumn.Title@]", ComponentLength.FromPercentage(100), ControlHorizontalAlignment.Left, True), New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center), New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)}
    End Function

    Protected Overrides Function CreateButtons() As IEnumerable(Of Button)
      Dim lButton As Button = Nothing
      Dim lButtons As New List(Of Button)

      lButton = New Button(Symbol.Create, "[@ManagementService.Ui.GlobalModulesSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.GlobalModulesSheet.ListPage.CreateButton.Tooltip@]")
      lButtons.Add(lButton)
      AddHandler lButton.Clicked, AddressOf Me.ListPage_CreateButton_Clicked

      Return lButtons
    End Function

#End Region

#Region "User interface handling"

    Protected Overrides Sub ReloadEntitiesTable()
      Dim lTableRows As ComponentCollection(Of Table.TableRow) = Me.ListPage_EntitiesTable.Rows

      ' Clears the rows first so that a reload replaces the rows instead of adding a second copy
      ' of them.
      lTableRows.Clear()
      For Each lGlobalModule In (From qGlobalModule In RuntimeContext.Repository.QueryEntities(Of GlobalModule) Order By qGlobalModule.Name)
        ' Each row carries its module as the row tag; the button cells are keyed "Edit" and
        ' "Delete".
        lTableRows.AddItem(New Table.TableRow(lGlobalModule)).Cells.AddItems(New Table.TableCell() _
          {New Table.TableTextCell(lGlobalModule.Name), New Table.TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.GlobalModulesSheet.ListPage.GlobalModulesTable.EditButton.Tooltip@]"),
           New Table.TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.GlobalModulesSheet.ListPage.GlobalModulesTable.DeleteButton.Tooltip@]")})
      Next
    End Sub

#End Region

#Region "Event handling"

    ''' <summary>
    ''' The sender key is not used, because this handler is wired only to the single create button.
    ''' </summary>
    Private Sub ListPage_CreateButton_Clicked(pSender As String)
      Me.DisplayCreateEntityWindow()
    End Sub

#End Region

  End Class
End Namespace
