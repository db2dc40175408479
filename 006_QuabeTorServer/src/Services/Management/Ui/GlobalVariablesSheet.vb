Namespace Services.Management.Ui
  Friend Class GlobalVariablesSheet
    Inherits EntityListSheet(Of Persistency.Entities.GlobalVariable)

#Region "Construction"

    Friend Sub New()
      MyBase.New(Ui.Symbol.User, "[@ManagementService.Ui.GlobalVariablesSheet.Title@]")

      ReloadEntitiesTable()
    End Sub

#End Region

#Region "Create Table Columns & Buttons"

    Protected Overrides Function CreateTableColumns() As IEnumerable(Of Ui.Table.TableColumn)
      Return {New Ui.Table.TableColumn("[@ManagementService.Ui.GlobalVariablesSheet.ListPage.GlobalVariablesTable.NameColumn.Title@]", Ui.ComponentLength.FromPercentage(25), Ui.ControlHorizontalAlignment.Left, True),
              New Ui.Table.TableColumn("[@ManagementService.Ui.GlobalVariablesSheet.ListPage.GlobalVariablesTable.ValueColumn.Title@]", Ui.ComponentLength.FromPercentage(75), Ui.ControlHorizontalAlignment.Left),
              New Ui.Table.TableColumn(String.Empty, Ui.ComponentLength.FromAbsolute(20), Ui.ControlHorizontalAlignment.Center),
              New Ui.Table.TableColumn(String.Empty, Ui.ComponentLength.FromAbsolute(20), Ui.ControlHorizontalAlignment.Center),
              New Ui.Table.TableColumn(String.Empty, Ui.ComponentLength.FromAbsolute(20), Ui.ControlHorizontalAlignment.Center)}
    End Function

    Protected Overrides Function CreateButtons() As IEnumerable(Of Ui.Button)
      Dim lButton As Ui.Button = Nothing
      Dim lButtons As New List(Of Ui.Button)

      lButton = New Ui.Button(Ui.Symbol.Create, "[@ManagementService.Ui.GlobalVariablesSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.GlobalVariablesSheet.ListPage.CreateButton.Tooltip@]")
      lButtons.Add(lButton)
      AddHandler lButton.Clicked, AddressOf ListPage_CreateButton_Clicked

      Return lButtons
    End Function

#End Region

#Region "Reload Entities"

    Protected Overrides Sub ReloadEntitiesTable()
      With ListPage_EntitiesTable.Rows
        .Clear()

        For Each lGlobalVariable In From qGlobalVariable In Runtime.RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.GlobalVariable)()
                                    Order By qGlobalVariable.Name
          With .AddItem(New Ui.Table.TableRow(lGlobalVariable))
            With .Cells
              .Add(New Ui.Table.TableTextCell(lGlobalVariable.Name))
              .Add(New Ui.Table.TableTextCell(lGlobalVariable.Value.ToCode()))
              .AddItems({New Ui.Table.TableButtonCell("Edit",
                                                      Ui.Symbol.Edit,
                                                      "[@ManagementService.Ui.GlobalVariablesSheet.ListPage.GlobalVariablesTable.EditButton.Tooltip@]"),
                         New Ui.Table.TableButtonCell("Delete",
                                                            Ui.Symbol.Delete,
                                                            "[@ManagementService.Ui.GlobalVariablesSheet.ListPage.GlobalVariablesTable.DeleteButton.Tooltip@]"),
                         New Ui.Table.TableButtonCell("ViewDependencies",
                                                      Ui.Symbol.Dependencies,
                                                      "[@ManagementService.Ui.GlobalVariablesSheet.ListPage.GlobalVariablesTable.ViewDependenciesButton.Tooltip@]")})
            End With
          End With
        Next lGlobalVariable
      End With
    End Sub

#End Region

#Region "Event Handling"

    Private Sub ListPage_CreateButton_Clicked(pSender As String)
      DisplayCreateEntityWindow()
    End Sub

#End Region

  End Class
End Namespace
