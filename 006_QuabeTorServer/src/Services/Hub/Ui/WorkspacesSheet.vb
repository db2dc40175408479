' Lists the workspaces available in the hub, sorted by name, each with an Activate button.
' Activate makes that workspace the session's current one and refreshes the page, and any other
' cell button goes to the base class.
Imports QuabeTor.Server.Messaging
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Query
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Services
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.Table

Namespace Services.Hub.Ui
    Friend Class WorkspacesSheet
        Inherits EntityListSheet(Of Workspace)

#Region "CONSTRUCTORS"
        Friend Sub New()
            MyBase.New(Symbol.Workspace, "[@HubService.Ui.WorkspacesSheet.Title@]")

            ' Fills the table once when the sheet is created.
            ReloadEntitiesTable()
        End Sub
#End Region

#Region "METHODS"
        Protected Overrides Function CreateTableColumns() As IEnumerable(Of TableColumn)
            ' Two columns, matching the two cells of each row: the name at full width and a
            ' 20-pixel column for the button.
            Return New TableColumn() {New TableColumn("[@HubService.Ui.WorkspacesSheet.ListPage.WorkspacesTable.NameColumn.Title@]", ComponentLength.FromPercentage(100), ControlHorizontalAlignment.Left, True),
                                      New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right)}
        End Function

        Protected Overrides Function CreateButtons() As IEnumerable(Of Button)
            ' The sheet has no toolbar buttons of its own.
            Return New Button() {}
        End Function

        Protected Overrides Sub ReloadEntitiesTable()
            With ListPage_EntitiesTable.Rows
                ' Clears the table first, so a reload never shows a workspace twice.
                .Clear()

                For Each lWorkspace In From qWorkspace In HubService.GetAvailableWorkspaces Order By qWorkspace.Name
                    ' Each row carries its workspace; the button key "Activate" must match the
                    ' case in the click handler.
                    .AddItem(New TableRow(lWorkspace)).Cells.AddItems(New TableCell() {New TableTextCell(lWorkspace.Name),
                                                                                        New TableButtonCell("Activate", Symbol.Activate, "[@HubService.Ui.WorkspacesSheet.ListPage.WorkspacesTable.ActivateButton.Tooltip@]")})
                Next
            End With
        End Sub

        Protected Overrides Sub ListPage_EntitiesTable_CellButtonClicked(pSender As System.String, pData As System.String)
            Select Case pSender
                Case "Activate"
                    ' pData is parsed as a Guid, which throws a FormatException on malformed text,
                    ' and the workspace with that id is loaded from the repository.
                    UiServiceRequestContext.Session.CurrentWorkspace = RuntimeContext.Repository.QueryEntity(Of Workspace)(New Guid(pData))

                    ' Refreshes the page so it reflects the newly active workspace.
                    Page.CastAs(Of ServicePage).UpdateUserInterface()

                Case Else
                    MyBase.ListPage_EntitiesTable_CellButtonClicked(pSender, pData)
            End Select
        End Sub
#End Region

    End Class
End Namespace
