' Lists every value table of the workspace, ordered by name, with its name, datasource, value
' field, last reload time and five per-row buttons. The overrides supply the base list sheet's
' columns, toolbar button and rows. Row button clicks arrive in
' ListPage_EntitiesTable_CellButtonClicked, which handles copy and reload here and passes the
' other commands to the base class. The create button opens the base class's create-entity window.
Imports QuabeTor.Server.Ui.Table
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Data

Namespace Services.Management.Ui
  Friend Class ValueTablesSheet
    Inherits EntityListSheet(Of ValueTable)

    Friend Sub New()
      MyBase.New(Server.Ui.Symbol.Table, "[@ManagementService.Ui.ValueTablesSheet.Title@]", ManagementService.EntityWindowManager)
      ' Rows are filled right away, so the sheet is populated as soon as it is built.
      ReloadEntitiesTable()
    End Sub


    ''' <summary>
    ''' Nine columns: four data columns at 30, 30, 20 and 20 percent (100 in total), then five fixed
    ''' 20-unit columns for the button cells. Their order must match the cell order built in
    ''' ReloadEntitiesTable.
    ''' </summary>
    Protected Overrides Function CreateTableColumns() As IEnumerable(Of TableColumn)
      Return {New TableColumn("[@ManagementService.Ui.ValueTablesSheet.ListPage.ValueTablesTable.NameColumn.Title@]",
                              Server.Ui.ComponentLength.FromPercentage(30),
                              Server.Ui.ControlHorizontalAlignment.Left,
                              True),
              New TableColumn("[@ManagementService.Ui.ValueTablesSheet.ListPage.ValueTablesTable.DatasourceColumn.Title@]",
                              Server.Ui.ComponentLength.FromPercentage(30),
                              Server.Ui.ControlHorizontalAlignment.Left,
                              True),
              New TableColumn("[@ManagementService.Ui.ValueTablesSheet.ListPage.ValueTablesTable.ValueFieldNameColumn.Title@]",
                              Server.Ui.ComponentLength.FromPercentage(20),
                              Server.Ui.ControlHorizontalAlignment.Left,
                              True),
              New TableColumn("[@ManagementService.Ui.ValueTablesSheet.ListPage.ValueTablesTable.LastReloadColumn.Title@]",
                              Server.Ui.ComponentLength.FromPercentage(20),
                              Server.Ui.ControlHorizontalAlignment.Center,
                              True),
              New TableColumn(String.Empty,
                              Server.Ui.ComponentLength.FromAbsolute(20.0),
                              Server.Ui.ControlHorizontalAlignment.Center),
              New TableColumn(String.Empty,
                              Server.Ui.ComponentLength.FromAbsolute(20.0),
                              Server.Ui.ControlHorizontalAlignment.Center),
              New TableColumn(String.Empty,
                              Server.Ui.ComponentLength.FromAbsolute(20.0),
                              Server.Ui.ControlHorizontalAlignment.Center),
              New TableColumn(String.Empty,
                              Server.Ui.ComponentLength.FromAbsolute(20.0),
                              Server.Ui.ControlHorizontalAlignment.Center),
              New TableColumn(String.Empty,
                              Server.Ui.ComponentLength.FromAbsolute(20.0),
                              Server.Ui.ControlHorizontalAlignment.Center)}
    End Function


    ''' <summary>
    ''' The toolbar has just one button; its click opens the create window through
    ''' ListPage_CreateButton_Clicked.
    ''' </summary>
    Protected Overrides Function CreateButtons() As IEnumerable(Of Server.Ui.Button)
      Dim createButton As Server.Ui.Button = Nothing
      Dim buttons As List(Of Server.Ui.Button) = New List(Of Server.Ui.Button)
      'command buttons
      createButton = New Server.Ui.Button(Server.Ui.Symbol.Create, "[@ManagementService.Ui.ValueTablesSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.ValueTablesSheet.ListPage.CreateButton.Tooltip@]")
      buttons.Add(createButton)
      AddHandler createButton.Clicked, AddressOf ListPage_CreateButton_Clicked
      Return buttons
    End Function


    ''' <summary>
    ''' Rows are cleared and rebuilt from scratch on every call. Each row is constructed from its
    ''' ValueTable entity.
    ''' </summary>
    Protected Overrides Sub ReloadEntitiesTable()
      With ListPage_EntitiesTable.Rows
        .Clear()

        ' The Select is an identity projection; the OrderBy sorts by name.
        For Each lValueTable As ValueTable In Server.Data.WorkspaceContext.GetValueTables().Select(Function(qValueTable) qValueTable).OrderBy(Function(qValueTable) qValueTable.Name)
          Dim valueTableRow As Server.Ui.Table.TableRow = .AddItem(New Server.Ui.Table.TableRow(lValueTable))
          ' The reload time is converted from UTC into the user's local time and passed both as
          ' formatted text and as the raw converted value. The button cells' first arguments
          ' (Edit, CreateCopy, Reload, Delete, ViewDependencies) are the command names that reach
          ' the click handler as pSender.
          valueTableRow.Cells.AddItems({New TableTextCell(lValueTable.Name, False),
                                        New TableTextCell(lValueTable.Datasource.Name, False),
                                        New TableTextCell(lValueTable.ValueFieldName, False),
                                        New TableTextCell(ServiceRequestContext.User.FormatShortDateTime(ServiceRequestContext.User.ConvertUtcToLclDateTime(lValueTable.LastReloadDateTimeUtc), " "),
                                                          ServiceRequestContext.User.ConvertUtcToLclDateTime(lValueTable.LastReloadDateTimeUtc),
                                                          False),
                                        New TableButtonCell("Edit", Server.Ui.Symbol.Edit, "[@ManagementService.Ui.ValueTablesSheet.ListPage.ValueTablesTable.EditButton.Tooltip@]"),
                                        New TableButtonCell("CreateCopy", Server.Ui.Symbol.Clone, "[@ManagementService.Ui.ValueTablesSheet.ListPage.ValueTablesTable.CreateCopyButton.Tooltip@]"),
                                        New TableButtonCell("Reload", Server.Ui.Symbol.Refresh, "[@ManagementService.Ui.ValueTablesSheet.ListPage.ValueTablesTable.ReloadButton.Tooltip@]"),
                                        New TableButtonCell("Delete", Server.Ui.Symbol.Delete, "[@ManagementService.Ui.ValueTablesSheet.ListPage.ValueTablesTable.DeleteButton.Tooltip@]"),
                                        New TableButtonCell("ViewDependencies", Server.Ui.Symbol.Dependencies, "[@ManagementService.Ui.ValueTablesSheet.ListPage.ValueTablesTable.ViewDependenciesButton.Tooltip@]")})
        Next
      End With
    End Sub


    ''' <summary>
    ''' pSender is a button command name and pData is the row entity's id as a Guid string. New Guid
    ''' throws a FormatException if pData is not in Guid format.
    ''' </summary>
    Protected Overrides Sub ListPage_EntitiesTable_CellButtonClicked(pSender As String, pData As String)
      Select Case pSender
        Case "CreateCopy"
          Dim valueTableCopy As ValueTable = DirectCast(RuntimeContext.Repository.QueryEntity(Of ValueTable)(New Guid(pData)).GetCopy(), ValueTable)

          ' The copy's name gets "_Copy_" plus the local date, hour and minute, and seconds. Two
          ' copies of the same table made within one second therefore get identical names.
          valueTableCopy.Name &= "_Copy_" & DateTime.Now.ToString("yyyyMMdd_HHmm_ss")
          valueTableCopy.Persist()
          ' The copy is persisted before the reload, so the new row shows up in the rebuilt table.
          ReloadEntitiesTable()

        Case "Reload"
          RuntimeContext.Repository.QueryEntity(Of ValueTable)(New Guid(pData)).Reload()
          ' The table is rebuilt so the new last reload time is shown.
          ReloadEntitiesTable()

        Case Else
          ' Edit, Delete and ViewDependencies fall through to the base sheet.
          MyBase.ListPage_EntitiesTable_CellButtonClicked(pSender, pData)
      End Select
    End Sub


    ''' <summary>
    ''' Ignores the sender and opens the base class's window for creating a new value table.
    ''' </summary>
    Private Sub ListPage_CreateButton_Clicked(pSender As String)
      DisplayCreateEntityWindow()
    End Sub
  End Class
End Namespace
