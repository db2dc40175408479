' Lists every global variable from the repository in a table sorted by name, showing each value
' through ToCode. Every row gets edit, delete and view-dependencies buttons. The base list sheet
' drives the columns, buttons and reload, and it also handles all three cell buttons because this
' class adds no cell-click handling. No permission check is made, so the create button and every
' row action are shown to every user.
Namespace Services.Management.Ui
  Friend Class GlobalVariablesSheet
    Inherits EntityListSheet(Of Persistency.Entities.GlobalVariable)

#Region "Construction"

    Friend Sub New()
      MyBase.New(QuabeTor.Server.Ui.Symbol.User, "[@ManagementService.Ui.GlobalVariablesSheet.Title@]", ManagementService.EntityWindowManager)

      ' The table is filled once during construction; the base class decides on later reloads.
      ReloadEntitiesTable()
    End Sub

#End Region

#Region "Create Table Columns & Buttons"

    ''' <summary>
    ''' Name and value split the width 25/75. Only the name column gets the trailing True flag. The
    ''' three fixed 20-unit columns match the three button cells each row adds.
    ''' </summary>
    Protected Overrides Function CreateTableColumns() As IEnumerable(Of QuabeTor.Server.Ui.Table.TableColumn)
      Return {New QuabeTor.Server.Ui.Table.TableColumn("[@ManagementService.Ui.GlobalVariablesSheet.ListPage.GlobalVariablesTable.NameColumn.Title@]", QuabeTor.Server.Ui.ComponentLength.FromPercentage(25), QuabeTor.Server.Ui.ControlHorizontalAlignment.Left, True),
              New QuabeTor.Server.Ui.Table.TableColumn("[@ManagementService.Ui.GlobalVariablesSheet.ListPage.GlobalVariablesTable.ValueColumn.Title@]", QuabeTor.Server.Ui.ComponentLength.FromPercentage(75), QuabeTor.Server.Ui.ControlHorizontalAlignment.Left),
              New QuabeTor.Server.Ui.Table.TableColumn(String.Empty, QuabeTor.Server.Ui.ComponentLength.FromAbsolute(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center),
              New QuabeTor.Server.Ui.Table.TableColumn(String.Empty, QuabeTor.Server.Ui.ComponentLength.FromAbsolute(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center),
              New QuabeTor.Server.Ui.Table.TableColumn(String.Empty, QuabeTor.Server.Ui.ComponentLength.FromAbsolute(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center)}
    End Function

    Protected Overrides Function CreateButtons() As IEnumerable(Of QuabeTor.Server.Ui.Button)
      Dim lButton As QuabeTor.Server.Ui.Button = Nothing
      Dim lButtons As New List(Of QuabeTor.Server.Ui.Button)

      ' Added unconditionally, unlike the datasource sheet's permission-gated create button.
      lButton = New QuabeTor.Server.Ui.Button(QuabeTor.Server.Ui.Symbol.Create, "[@ManagementService.Ui.GlobalVariablesSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.GlobalVariablesSheet.ListPage.CreateButton.Tooltip@]")
      lButtons.Add(lButton)
      AddHandler lButton.Clicked, AddressOf ListPage_CreateButton_Clicked

      Return lButtons
    End Function

#End Region

#Region "Reload Entities"

    ''' <summary>
    ''' Clears all rows first, then reads from the repository directly rather than through a
    ''' workspace context, so the list is not scoped to a workspace.
    ''' </summary>
    Protected Overrides Sub ReloadEntitiesTable()
      With ListPage_EntitiesTable.Rows
        .Clear()

        For Each lGlobalVariable In From qGlobalVariable In Runtime.RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.GlobalVariable)()
                                    Order By qGlobalVariable.Name
          With .AddItem(New QuabeTor.Server.Ui.Table.TableRow(lGlobalVariable))
            With .Cells
              .Add(New QuabeTor.Server.Ui.Table.TableTextCell(lGlobalVariable.Name))
              ' The value is shown as its ToCode text, not its plain string form.
              .Add(New QuabeTor.Server.Ui.Table.TableTextCell(lGlobalVariable.Value.ToCode()))
              ' The names Edit, Delete and ViewDependencies reach the base class's cell-click
              ' handler as pSender.
              .AddItems({New QuabeTor.Server.Ui.Table.TableButtonCell("Edit",
                                                      QuabeTor.Server.Ui.Symbol.Edit,
                                                      "[@ManagementService.Ui.GlobalVariablesSheet.ListPage.GlobalVariablesTable.EditButton.Tooltip@]"),
                         New QuabeTor.Server.Ui.Table.TableButtonCell("Delete",
                                                            QuabeTor.Server.Ui.Symbol.Delete,
                                                            "[@ManagementService.Ui.GlobalVariablesSheet.ListPage.GlobalVariablesTable.DeleteButton.Tooltip@]"),
                         New QuabeTor.Server.Ui.Table.TableButtonCell("ViewDependencies",
                                                      QuabeTor.Server.Ui.Symbol.Dependencies,
                                                      "[@ManagementService.Ui.GlobalVariablesSheet.ListPage.GlobalVariablesTable.ViewDependenciesButton.Tooltip@]")})
            End With
          End With
        Next lGlobalVariable
      End With
    End Sub

#End Region

#Region "Event Handling"

    ''' <summary>
    ''' No type choice is needed here, so the create window opens directly, without the Type
    ''' argument the datasource sheet passes.
    ''' </summary>
    Private Sub ListPage_CreateButton_Clicked(pSender As String)
      DisplayCreateEntityWindow()
    End Sub

#End Region

  End Class
End Namespace
