' Lists the identity providers stored in the repository, sorted by name, in a management window
' sheet. Each row has edit, delete and view-dependencies buttons, and a create button sits under
' the table. The constructor builds one page holding a group with the table and the button, wires
' the handlers, adds a Close header button and then fills the table. Creating takes two windows: a
' type browser first, whose result tag gives the Type for an entity window. The table reloads
' after a delete, and after an entity window closes only if data changed.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class IdentityProvidersSheet
    Inherits WindowSheet

#Region "List page"

    ''' <summary>
    ''' Five columns: name and type split the free width evenly by percentage, and three fixed
    ''' 20-wide columns hold the row buttons. Each row built in ReloadIdentityProvidersTable
    ''' supplies its cells in this order.
    ''' </summary>
    Private ReadOnly ListPage_IdentityProvidersTable As New Table(New Table.TableColumn() _
      {New Table.TableColumn("[@ManagementService.Ui.IdentityProvidersSheet.ListPage.IdentityProvidersTable.NameColumn.Title@]", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left),
        New Table.TableColumn("[@ManagementService.Ui.IdentityProvidersSheet.ListPage.IdentityProvidersTable.TypeColumn.Title@]", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left), New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center), New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center), New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)})

    Private ReadOnly ListPage_CreateButton As New Button(Symbol.Create, "[@ManagementService.Ui.IdentityProvidersSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.IdentityProvidersSheet.ListPage.CreateButton.Tooltip@]")

#End Region

#Region "Construction"

    Friend Sub New()
      MyBase.New(Symbol.IdentityProvider, "[@ManagementService.Ui.IdentityProvidersSheet.Title@]")

      Dim lFormComponents As ComponentCollection(Of Component)

      ' AddItem returns the item it added, so the chain yields the components of the new Group;
      ' the table and then the create button are added to it in that order.
      lFormComponents = Me.Pages.AddItem(New Sheet.SheetPage("List")).
        Components.AddItem(New Group).CastAs(Of Group).Components

      lFormComponents.Add(Me.ListPage_IdentityProvidersTable)
      AddHandler Me.ListPage_IdentityProvidersTable.CellButtonClicked, AddressOf Me.ListPage_IdentityProvidersTable_CellButtonClicked

      lFormComponents.Add(Me.ListPage_CreateButton)
      AddHandler Me.ListPage_CreateButton.Clicked, AddressOf Me.ListPage_CreateButton_Clicked

      Me.SelectedPage = Me.Pages.First

      Me.HeaderButtons.Add(New Button(Symbol.Okay, "[@ManagementService.Ui.IdentityProvidersSheet.HeaderButton.Close.Tooltip@]"))
      ' The key is set on the button just added, and the header handler below matches this exact
      ' string.
      Me.HeaderButtons.Last.Key = "Close"
      AddHandler Me.HeaderButtonClicked,
        Sub(pSender As String)
          Select Case pSender
            Case "Close"
              ' The result is built from the window alone, so the opener gets no tag or
              ' changed-data flag from this sheet.
              Me.Window.Close(New Window.WindowResult(Me.Window))
          End Select
        End Sub

      ' Runs last, so the table is already on the page and its handlers are wired before rows are
      ' added.
      Me.ReloadIdentityProvidersTable()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(750)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(375)
    End Function

#End Region

#Region "Helper methods"

    Private Sub ReloadIdentityProvidersTable()
      ' Declared outside the loop, reset per row and given the label only when the type is exactly
      ' OpenIdConnectIdentityProvider, so subclasses do not match this check.
      Dim lIdentityProviderTypeName As String = String.Empty
      Dim lTableRows As ComponentCollection(Of Table.TableRow) = Me.ListPage_IdentityProvidersTable.Rows

      ' Cleared first so that each reload rebuilds every row instead of adding duplicates next to
      ' old ones.
      lTableRows.Clear()
      For Each lIdentityProvider In (From qIdentityProvider In RuntimeContext.Repository.QueryEntities(Of IdentityProvider) Order By qIdentityProvider.Name)
        If lIdentityProvider.GetType Is GetType(OpenIdConnectIdentityProvider) Then
          lIdentityProviderTypeName = "[@Core.Phrase.IdentityProviderType.OpenIdConnect@]"
        Else
          lIdentityProviderTypeName = String.Empty
        End If

        ' The entity goes into the row so the Edit handler can read it back from the row's Tag.
        lTableRows.AddItem(New Table.TableRow(lIdentityProvider)).Cells.AddItems(New Table.TableCell() _
          {New Table.TableTextCell(lIdentityProvider.Name), New Table.TableTextCell(lIdentityProviderTypeName),
           New Table.TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.IdentityProvidersSheet.ListPage.IdentityProvidersTable.EditButton.Tooltip@]"), New Table.TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.IdentityProvidersSheet.ListPage.IdentityProvidersTable.DeleteButton.Tooltip@]"), New Table.TableButtonCell("ViewDependencies", Symbol.Dependencies, "[@ManagementService.Ui.IdentityProvidersSheet.ListPage.IdentityProvidersTable.ViewDependenciesButton.Tooltip@]")})

      Next
    End Sub

#End Region

#Region "Event handling"

    ''' <summary>
    ''' pSender is the key given to the TableButtonCell, and pData identifies the clicked row.
    ''' </summary>
    Private Sub ListPage_IdentityProvidersTable_CellButtonClicked(pSender As String, pData As String)
      Select Case pSender
        Case "Edit"
          ' Edit takes the entity from the row itself, while Delete and ViewDependencies parse the
          ' same pData as a Guid and query the repository again.
          Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(DirectCast(Me.ListPage_IdentityProvidersTable.GetRow(pData).Tag, Entity), AddressOf Me.IdentityProviderWindow_Closed))
        Case "Delete"
          ' The reload is passed as a callback and is not called here, so the table is refreshed
          ' through UiSupporter.
          UiSupporter.DeleteEntity(RuntimeContext.Repository.QueryEntity(Of IdentityProvider)(New Guid(pData)), AddressOf Me.ReloadIdentityProvidersTable)
        Case "ViewDependencies"
          Me.Page.DisplayWindow(New Window(New DependenciesSheet(RuntimeContext.Repository.QueryEntity(Of IdentityProvider)(New Guid(pData)))))
      End Select
    End Sub

    Private Sub ListPage_CreateButton_Clicked(pSender As String)
      ' Only the provider type is picked here; the entity window opens when this browser closes.
      Me.Page.DisplayWindow(BrowserSheet.CreateIdentityProviderTypeBrowserWindow(AddressOf Me.BrowseIdentityProviderTypeWindow_Closed))
    End Sub

    Private Sub BrowseIdentityProviderTypeWindow_Closed(pResult As Window.WindowResult)
      If Not pResult.HasBeenCancelled Then
        ' Tag holds the chosen Type, so a new entity of that type is edited and not an existing
        ' one.
        Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(DirectCast(pResult.Tag, Type), AddressOf Me.IdentityProviderWindow_Closed))
      End If
    End Sub

    Private Sub IdentityProviderWindow_Closed(pResult As Window.WindowResult)
      ' Closing without changes keeps the current rows and skips a repository query.
      If pResult.HasDataBeenChanged Then
        Me.ReloadIdentityProvidersTable()
      End If
    End Sub

#End Region

  End Class
End Namespace
