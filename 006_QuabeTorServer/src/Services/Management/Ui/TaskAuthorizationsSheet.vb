' Shows one task's authorizations in a window sheet. Each authorization gets a row with its user
' container's type, its name, its localized permissions, and edit and delete buttons. The
' constructor builds a single list page, wires the handlers, adds a close header button and fills
' the table. Edit, create and delete each hand off to another window or helper, which then calls
' ReloadTaskAuthorizationsTable. That method rebuilds every row from a repository query filtered
' on the task stored in _Task.
Namespace Services.Management.Ui
  Friend Class TaskAuthorizationsSheet
    Inherits WindowSheet

#Region "Controls"
    ''' <summary>
    ''' Three text columns split the width 30/30/40 percent, followed by two fixed 20-wide button
    ''' columns with empty titles. ReloadTaskAuthorizationsTable must add each row's cells in this
    ''' same column order.
    ''' </summary>
    Private _ListPage_TaskAuthorizationsTable As New QuabeTor.Server.Ui.Table(New QuabeTor.Server.Ui.Table.TableColumn() {New QuabeTor.Server.Ui.Table.TableColumn("[@ManagementService.Ui.TaskAuthorizationsSheet.ListPage.TaskAuthorizationsTable.TypeColumn.Title@]", QuabeTor.Server.Ui.ComponentLength.FromPercentage(30), QuabeTor.Server.Ui.ControlHorizontalAlignment.Left),
                                                                                                                      New QuabeTor.Server.Ui.Table.TableColumn("[@ManagementService.Ui.TaskAuthorizationsSheet.ListPage.TaskAuthorizationsTable.NameColumn.Title@]", QuabeTor.Server.Ui.ComponentLength.FromPercentage(30), QuabeTor.Server.Ui.ControlHorizontalAlignment.Left),
                                                                                                                      New QuabeTor.Server.Ui.Table.TableColumn("[@ManagementService.Ui.TaskAuthorizationsSheet.ListPage.TaskAuthorizationsTable.PermissionsColumn.Title@]", QuabeTor.Server.Ui.ComponentLength.FromPercentage(40), QuabeTor.Server.Ui.ControlHorizontalAlignment.Left),
                                                                                                                      New QuabeTor.Server.Ui.Table.TableColumn(String.Empty, QuabeTor.Server.Ui.ComponentLength.FromAbsolute(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center),
                                                                                                                      New QuabeTor.Server.Ui.Table.TableColumn(String.Empty, QuabeTor.Server.Ui.ComponentLength.FromAbsolute(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center)
                                                                                                                     })
    Private ReadOnly ListPage_CreateButton As New QuabeTor.Server.Ui.Button(QuabeTor.Server.Ui.Symbol.Create, "[@ManagementService.Ui.TaskAuthorizationsSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.TaskAuthorizationsSheet.ListPage.CreateButton.Tooltip@]")
#End Region

#Region "Attributes"
    ''' <summary>
    ''' Set once by the constructor. It is the filter for the authorization query and is passed to
    ''' every entity window opened from this sheet.
    ''' </summary>
    Private _Task As Persistency.Entities.Task = Nothing
#End Region

#Region "Properties"
    Private ReadOnly Property ListPage_TaskAuthorizationsTable As QuabeTor.Server.Ui.Table
      Get
        Return _ListPage_TaskAuthorizationsTable
      End Get
    End Property

    Private ReadOnly Property Task As Persistency.Entities.Task
      Get
        Return _Task
      End Get
    End Property

#End Region

#Region "Constructors"
    Friend Sub New(pTask As Persistency.Entities.Task)
      MyBase.New(QuabeTor.Server.Ui.Symbol.Authorization, "[@ManagementService.Ui.TaskAuthorizationsSheet.Title@]")

      _Task = pTask

#Region "List Page"
      ' Adds the page, then a group to that page, and keeps the group's component list, so the
      ' table and create button sit inside the group rather than directly on the page.
      Dim qListPageComponents = Pages.AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.TaskAuthorizationsSheet.ListPage.Title@]")).Components.AddItem(New QuabeTor.Server.Ui.Group).CastAs(Of QuabeTor.Server.Ui.Group).Components

      qListPageComponents.Add(ListPage_TaskAuthorizationsTable)
      ' The Edit and Delete cell buttons arrive at this handler, which dispatches on the button
      ' key passed as pSender.
      AddHandler ListPage_TaskAuthorizationsTable.CellButtonClicked, AddressOf ListPage_WorkspaceAuthorizationsTable_CellButtonClicked
      qListPageComponents.Add(ListPage_CreateButton)
      AddHandler ListPage_CreateButton.Clicked, AddressOf ListPage_CreateButton_Clicked

#End Region

      ' The sheet has only one page, so this selects the list page.
      SelectedPage = Pages.First

      HeaderButtons.Add(New QuabeTor.Server.Ui.Button(QuabeTor.Server.Ui.Symbol.Okay, "[@ManagementService.Ui.TaskAuthorizationsSheet.HeaderButton.Close.Tooltip@]"))
      ' The handler below does not read this key, so any header button click closes the window.
      HeaderButtons.Last.Key = "Close"
      AddHandler HeaderButtonClicked, AddressOf Sheet_HeaderButtonClicked

      ' Must run after _Task is assigned, since the query filters on Task, so the sheet opens
      ' already showing current rows.
      ReloadTaskAuthorizationsTable()
    End Sub

    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(800)
    End Function

    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(600)
    End Function
#End Region

#Region "Functions"
    ''' <summary>
    ''' Clears all rows and re-queries the authorizations whose Task equals this sheet's task,
    ''' ordered by user container name. Each row carries its authorization entity in the TableRow,
    ''' which the Edit handler reads back through GetRow(pData).Tag.
    ''' </summary>
    Private Sub ReloadTaskAuthorizationsTable()
      ' Replaced with a fresh list for every authorization, so permission names never carry over
      ' from one row to the next.
      Dim qPermissionNames As List(Of String) = Nothing

      With ListPage_TaskAuthorizationsTable.Rows
        .Clear()

        For Each qTaskAuthorization In Runtime.RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.TaskAuthorization)(New Persistency.Querying.EntityPropertyQueryCondition("Task", Persistency.Querying.EntityPropertyQueryOperator.Equals, Task)).Select(Function(qTaskAuthoriation) qTaskAuthoriation).OrderBy(Function(qTaskAuthoriation) qTaskAuthoriation.UserContainer.GetName)
          qPermissionNames = New List(Of String)

          ' Sorts by the permission values themselves, not by their localized captions, so the
          ' displayed order can look unsorted in some languages. If an authorization has no
          ' permissions, String.Join yields an empty cell.
          For Each qPermission In qTaskAuthorization.CastAs(Of Persistency.Entities.TaskAuthorization).Permissions.Select(Function(qPermissionItem) qPermissionItem).OrderBy(Function(qPermissionItem) qPermissionItem)
            qPermissionNames.Add(Localization.LocalizationSupporter.GetEnumValueCaption(qPermission).GetLocalizedText)
          Next

          ' The button keys "Edit" and "Delete" must match the Select Case labels in the cell
          ' button handler, or clicks are ignored.
          .AddItem(New QuabeTor.Server.Ui.Table.TableRow(qTaskAuthorization)).Cells.AddItems({New QuabeTor.Server.Ui.Table.TableTextCell(Localization.LocalizationSupporter.GetEntityTypeSingularName(qTaskAuthorization.UserContainer.GetType).GetLocalizedText, False),
                                                                               New QuabeTor.Server.Ui.Table.TableTextCell(qTaskAuthorization.UserContainer.GetName, False),
                                                                               New QuabeTor.Server.Ui.Table.TableTextCell(String.Join(", ", qPermissionNames), False),
                                                                               New QuabeTor.Server.Ui.Table.TableButtonCell("Edit", QuabeTor.Server.Ui.Symbol.Edit, "[@ManagementService.Ui.TaskAuthorizationsSheet.ListPage.TaskAuthorizationsTable.EditButton.Tooltip@]"),
                                                                               New QuabeTor.Server.Ui.Table.TableButtonCell("Delete", QuabeTor.Server.Ui.Symbol.Delete, "[@ManagementService.Ui.TaskAuthorizationsSheet.ListPage.TaskAuthorizationsTable.DeleteButton.Tooltip@]")
                                                                              })
        Next
      End With
    End Sub

#End Region

#Region "Event Functions"
    ''' <summary>
    ''' pSender is the clicked button's key and pData identifies the row it belongs to.
    ''' </summary>
    Private Sub ListPage_WorkspaceAuthorizationsTable_CellButtonClicked(pSender As String, pData As String)
      Select Case pSender
        Case "Edit"
          Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(ListPage_TaskAuthorizationsTable.GetRow(pData).Tag,
                                                                        Sub(pResult)
                                                                          ' Reloads only when the edit window was not
                                                                          ' cancelled.
                                                                          If pResult.HasBeenCancelled = False Then
                                                                            ReloadTaskAuthorizationsTable()
                                                                          End If
                                                                        End Sub,
                                                                        Task))
        Case "Delete"
          ' pData must be a valid Guid string, or New Guid throws before any deletion. The reload
          ' method is passed as the callback that runs after the deletion.
          UiSupporter.DeleteEntity(Runtime.RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.TaskAuthorization)(New Guid(pData)), AddressOf ReloadTaskAuthorizationsTable)
      End Select
    End Sub

    Private Sub ListPage_CreateButton_Clicked(pSender As String)
      ' Passes the entity type instead of an existing row entity, again with Task as the last
      ' argument. The table reloads only if HasDataBeenChanged is true, so closing without saving
      ' leaves it untouched.
      Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(GetType(Persistency.Entities.TaskAuthorization),
                                                        Sub(pResult)
                                                          If pResult.HasDataBeenChanged = True Then
                                                            ReloadTaskAuthorizationsTable()
                                                          End If
                                                        End Sub,
                                                        Task))
    End Sub

    Private Sub Sheet_HeaderButtonClicked()
      ' Closes with a result carrying Nothing for both values and False for both flags.
      Window.Close(New QuabeTor.Server.Ui.Window.WindowResult(Window, Nothing, Nothing, False, False))
    End Sub
#End Region
  End Class
End Namespace
