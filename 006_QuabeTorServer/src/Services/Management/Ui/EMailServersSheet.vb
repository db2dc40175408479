' Lists every stored e-mail server in a table with edit, delete and dependency buttons on each
' row, plus a create button and a close header button. Creating takes two windows: a type browser
' picks the server class, then an entity window for that type opens. Both the edit and create
' windows report back to EMailServerWindow_Closed, which reloads the table only when data changed.
' Deleting reloads the table through a callback passed to DeleteEntity. Each row carries its
' server entity as its tag, and the row key arrives in the handlers as pData.
Namespace Services.Management.Ui
  Friend Class EMailServersSheet
    Inherits QuabeTor.Server.Ui.WindowSheet

    Private ReadOnly ListPage_EMailServersTable As QuabeTor.Server.Ui.Table
    Private ReadOnly ListPage_CreateButton As QuabeTor.Server.Ui.Button

    Friend Sub New()
      MyBase.New(QuabeTor.Server.Ui.Symbol.EMail, "[@ManagementService.Ui.EMailServersSheet.Title@]")

      ' Five columns: name and type at 50% each, then three 20-pixel button columns in the same
      ' order as the button cells added to each row.
      Me.ListPage_EMailServersTable = New QuabeTor.Server.Ui.Table({New QuabeTor.Server.Ui.Table.TableColumn("[@ManagementService.Ui.EMailServersSheet.ListPage.EMailServersTable.NameColumn.Title@]", QuabeTor.Server.Ui.ComponentLength.FromPercentage(50), QuabeTor.Server.Ui.ControlHorizontalAlignment.Left),
                                                    New QuabeTor.Server.Ui.Table.TableColumn("[@ManagementService.Ui.EMailServersSheet.ListPage.EMailServersTable.TypeColumn.Title@]", QuabeTor.Server.Ui.ComponentLength.FromPercentage(50), QuabeTor.Server.Ui.ControlHorizontalAlignment.Left),
                                                    New QuabeTor.Server.Ui.Table.TableColumn(String.Empty, QuabeTor.Server.Ui.ComponentLength.FromAbsolute(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center),
                                                    New QuabeTor.Server.Ui.Table.TableColumn(String.Empty, QuabeTor.Server.Ui.ComponentLength.FromAbsolute(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center),
                                                    New QuabeTor.Server.Ui.Table.TableColumn(String.Empty, QuabeTor.Server.Ui.ComponentLength.FromAbsolute(20), QuabeTor.Server.Ui.ControlHorizontalAlignment.Center)})
      Me.ListPage_CreateButton = New QuabeTor.Server.Ui.Button(QuabeTor.Server.Ui.Symbol.Create, "[@ManagementService.Ui.EMailServersSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.EMailServersSheet.ListPage.CreateButton.Tooltip@]")

      With Me.Pages.AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("List")).Components.AddItem(New QuabeTor.Server.Ui.Group).CastAs(Of QuabeTor.Server.Ui.Group).Components
        .Add(Me.ListPage_EMailServersTable)
        AddHandler Me.ListPage_EMailServersTable.CellButtonClicked, AddressOf Me.ListPage_EMailServersTable_CellButtonClicked
        .Add(Me.ListPage_CreateButton)
        AddHandler Me.ListPage_CreateButton.Clicked, AddressOf Me.ListPage_CreateButton_Clicked
      End With

      ' Opens on the only page, the list.
      Me.SelectedPage = Me.Pages.First

      ' The key "Close" is what EMailServersSheet_HeaderButtonClicked matches on.
      Me.HeaderButtons.Add(New QuabeTor.Server.Ui.Button(QuabeTor.Server.Ui.Symbol.Okay, "[@ManagementService.Ui.EMailServersSheet.HeaderButton.Close.Tooltip@]")) : Me.HeaderButtons.Last.Key = "Close"

      AddHandler Me.HeaderButtonClicked, AddressOf Me.EMailServersSheet_HeaderButtonClicked

      ' Filled during construction, so the list is already populated when the window first shows.
      Me.ReloadEMailServersTable()
    End Sub

    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(750)
    End Function

    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(375)
    End Function

    Private Sub ReloadEMailServersTable()
      ' Holds the localized type label for the current row; only SMTP and Microsoft 365 Outlook
      ' servers are mapped.
      Dim lEmailServerType As String = String.Empty

      With Me.ListPage_EMailServersTable.Rows
        .Clear()

        ' Loads all e-mail servers sorted by name; the Select is an identity projection.
        For Each lEMailServer In Runtime.RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.EMailServer).Select(Function(qEMailServer) qEMailServer).OrderBy(Function(qEMailServer) qEMailServer.Name)
          Select Case lEMailServer.GetType
            Case GetType(Persistency.Entities.SmtpEMailServer)
              lEmailServerType = "[@Core.Phrase.EMailServerType.Smtp@]"
            Case GetType(Persistency.Entities.Microsoft365OutlookEMailServer)
              lEmailServerType = "[@Core.Phrase.EMailServerType.Microsoft365Outlook@]"
          End Select

          ' The row tag is the entity, and the button keys "Edit", "Delete" and "ViewDependencies"
          ' are what CellButtonClicked reports as pSender.
          .AddItem(New QuabeTor.Server.Ui.Table.TableRow(lEMailServer)).Cells.AddItems({New QuabeTor.Server.Ui.Table.TableTextCell(lEMailServer.Name, False),
                                                                        New QuabeTor.Server.Ui.Table.TableTextCell(lEmailServerType, False),
                                                                        New QuabeTor.Server.Ui.Table.TableButtonCell("Edit", QuabeTor.Server.Ui.Symbol.Edit, "[@ManagementService.Ui.EMailServersSheet.ListPage.EMailServersTable.EditButton.Tooltip@]"),
                                                                        New QuabeTor.Server.Ui.Table.TableButtonCell("Delete", QuabeTor.Server.Ui.Symbol.Delete, "[@ManagementService.Ui.EMailServersSheet.ListPage.EMailServersTable.DeleteButton.Tooltip@]"),
                                                                        New QuabeTor.Server.Ui.Table.TableButtonCell("ViewDependencies", QuabeTor.Server.Ui.Symbol.Dependencies, "[@ManagementService.Ui.EMailServersSheet.ListPage.EMailServersTable.ViewDependenciesButton.Tooltip@]")})
        Next
      End With
    End Sub

    Private Sub EMailServersSheet_HeaderButtonClicked(pSender As String)
      Select Case pSender
        Case "Close"
          ' Closes with both flags False and no tag; the close button is the only way out and
          ' reports no change.
          Me.Window.Close(New QuabeTor.Server.Ui.Window.WindowResult(Me.Window, Nothing, Nothing, False, False))
      End Select
    End Sub

    ''' <summary>
    ''' pSender is the clicked button's key and pData identifies the row. Edit takes the entity from
    ''' the row's tag, while Delete and ViewDependencies parse pData as a Guid and query the entity
    ''' again.
    ''' </summary>
    Private Sub ListPage_EMailServersTable_CellButtonClicked(pSender As String, pData As String)
      Select Case pSender
        Case "Edit"
          Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(CType(Me.ListPage_EMailServersTable.GetRow(pData).Tag, Persistency.Entity), AddressOf Me.EMailServerWindow_Closed))
        Case "Delete"
          ' ReloadEMailServersTable is passed as the callback so the table is refreshed after
          ' deletion.
          QuabeTor.Server.Ui.UiSupporter.DeleteEntity(Runtime.RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.EMailServer)(New Guid(pData)), AddressOf Me.ReloadEMailServersTable)
        Case "ViewDependencies"
          Me.Page.DisplayWindow(New QuabeTor.Server.Ui.Window(New DependenciesSheet(Runtime.RuntimeContext.Repository.QueryEntity(Of Persistency.Entities.EMailServer)(New Guid(pData)))))
      End Select
    End Sub

    Private Sub ListPage_CreateButton_Clicked(pSender As String)
      ' The browser returns the chosen server Type in its result tag.
      Me.Page.DisplayWindow(QuabeTor.Server.Ui.BrowserSheet.CreateEMailServerTypeBrowserWindow(AddressOf Me.BrowseEMailServerTypeWindow_Closed))
    End Sub

    Private Sub BrowseEMailServerTypeWindow_Closed(pResult As QuabeTor.Server.Ui.Window.WindowResult)
      If Not pResult.HasBeenCancelled Then
        ' Nothing opens when the browser is cancelled. Otherwise an entity window is created for
        ' the chosen type and shares the edit path's close handler.
        Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(CType(pResult.Tag, Type), AddressOf Me.EMailServerWindow_Closed))
      End If
    End Sub

    Private Sub EMailServerWindow_Closed(pResult As QuabeTor.Server.Ui.Window.WindowResult)
      ' The table is requeried only on change, so a cancelled or unchanged edit leaves the list as
      ' it is.
      If pResult.HasDataBeenChanged Then
        Me.ReloadEMailServersTable()
      End If
    End Sub

  End Class
End Namespace
