' Builds the settings entry sheet: one page holding a grid of clickable tiles, one per
' configuration area, each tagged with a string. The constructor lays out the tiles and subscribes
' to the grid's CellClicked event. The handler maps the clicked tag to a configuration sheet and
' opens it in a new window through Page.DisplayWindow. The tag strings in the constructor and in
' the handler must match, or a click opens nothing.
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Web

Namespace Services.Management.Ui
  Friend Class SettingsSheet
    Inherits PageSheet
#Region "Fields - Page - Overview"
    Private WithEvents OverviewPage_Grid As New TileGrid
#End Region
#Region "Constructors"
    Friend Sub New()
      MyBase.New(Symbol.Settings, "[@ManagementService.Ui.SettingsSheet.Title@]")
      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.SettingsSheet.OverviewPage.Title@]")).Components
        With OverviewPage_Grid
          .Width = ComponentLength.FromPercentage(100)
          .Height = ComponentLength.FromPercentage(100)
          ' Equal 50-pixel padding on all four sides keeps the tiles away from the edges of the
          ' grid, which fills the whole page.
          .CustomCssStyleProperties.AddItems({CssStylePaddingTopProperty.FromPixels(50), CssStylePaddingBottomProperty.FromPixels(50), CssStylePaddingLeftProperty.FromPixels(50), CssStylePaddingRightProperty.FromPixels(50)})
          ' The full layout is three rows of three tiles. Under a restricted SaaS edition the
          ' first seven tiles stay, but Backup and Deployment are left out, so the last row holds
          ' only EMailServers.
          If Data.EditionSupporter.IsSaasEditionRestricted() = False Then
            With .Rows.AddItem(New TileGrid.TileGridRow)
              ' The first argument is the tag that reaches the CellClicked handler. The symbol and
              ' the caption key set how the tile looks.
              .Cells.Add(New TileGrid.TileGridCell("License", Symbol.License, "[@ManagementService.Ui.SettingsSheet.OverviewPage.Tiles.License.Caption@]"))
              .Cells.Add(New TileGrid.TileGridCell("Server", Symbol.Server, "[@ManagementService.Ui.SettingsSheet.OverviewPage.Tiles.Server.Caption@]"))
              .Cells.Add(New TileGrid.TileGridCell("DataExchange", Symbol.DataExchange, "[@ManagementService.Ui.SettingsSheet.OverviewPage.Tiles.DataExchange.Caption@]"))
            End With
            With .Rows.AddItem(New TileGrid.TileGridRow)
              .Cells.Add(New TileGrid.TileGridCell("Calendars", Symbol.Calendar, "[@ManagementService.Ui.SettingsSheet.OverviewPage.Tiles.Calendars.Caption@]"))
              .Cells.Add(New TileGrid.TileGridCell("UserDirectories", Symbol.UserDirectory, "[@ManagementService.Ui.SettingsSheet.OverviewPage.Tiles.UserDirectories.Caption@]"))
              .Cells.Add(New TileGrid.TileGridCell("IdentityProviders", Symbol.IdentityProvider, "[@ManagementService.Ui.SettingsSheet.OverviewPage.Tiles.IdentityProviders.Caption@]"))
            End With
            With .Rows.AddItem(New TileGrid.TileGridRow)
              .Cells.Add(New TileGrid.TileGridCell("EMailServers", Symbol.EMail, "[@ManagementService.Ui.SettingsSheet.OverviewPage.Tiles.EMailServers.Caption@]"))
              .Cells.Add(New TileGrid.TileGridCell("Backup", Symbol.Backup, "[@ManagementService.Ui.SettingsSheet.OverviewPage.Tiles.Backup.Caption@]"))
              .Cells.Add(New TileGrid.TileGridCell("Deployment", Symbol.Deployment, "[@ManagementService.Ui.SettingsSheet.OverviewPage.Tiles.Deployment.Caption@]"))
            End With
          Else
            With .Rows.AddItem(New TileGrid.TileGridRow)
              .Cells.Add(New TileGrid.TileGridCell("License", Symbol.License, "[@ManagementService.Ui.SettingsSheet.OverviewPage.Tiles.License.Caption@]"))
              .Cells.Add(New TileGrid.TileGridCell("Server", Symbol.Server, "[@ManagementService.Ui.SettingsSheet.OverviewPage.Tiles.Server.Caption@]"))
              .Cells.Add(New TileGrid.TileGridCell("DataExchange", Symbol.DataExchange, "[@ManagementService.Ui.SettingsSheet.OverviewPage.Tiles.DataExchange.Caption@]"))
            End With
            With .Rows.AddItem(New TileGrid.TileGridRow)
              .Cells.Add(New TileGrid.TileGridCell("Calendars", Symbol.Calendar, "[@ManagementService.Ui.SettingsSheet.OverviewPage.Tiles.Calendars.Caption@]"))
              .Cells.Add(New TileGrid.TileGridCell("UserDirectories", Symbol.UserDirectory, "[@ManagementService.Ui.SettingsSheet.OverviewPage.Tiles.UserDirectories.Caption@]"))
              .Cells.Add(New TileGrid.TileGridCell("IdentityProviders", Symbol.IdentityProvider, "[@ManagementService.Ui.SettingsSheet.OverviewPage.Tiles.IdentityProviders.Caption@]"))
            End With
            With .Rows.AddItem(New TileGrid.TileGridRow)
              .Cells.Add(New TileGrid.TileGridCell("EMailServers", Symbol.EMail, "[@ManagementService.Ui.SettingsSheet.OverviewPage.Tiles.EMailServers.Caption@]"))
            End With
          End If
        End With
        .Add(OverviewPage_Grid)
        ' Subscribed after all rows exist, so a click on any tile reaches the handler with that
        ' tile's tag.
        AddHandler OverviewPage_Grid.CellClicked, AddressOf GeneralPage_Grid_CellClicked
      End With

      ' Shows the first entry of Pages. The overview page is the only page this constructor adds.
      SelectedPage = Pages.First
    End Sub
#End Region
#Region "Event Handlers - Page - Overview"
    ''' <summary>
    ''' Receives the tag of the clicked tile and opens the matching sheet in a new window. Each
    ''' click builds a new sheet instance. A tag with no Case falls through and does nothing. The
    ''' Backup and Deployment cases can only be hit from this grid when the constructor added their
    ''' tiles.
    ''' </summary>
    Private Sub GeneralPage_Grid_CellClicked(pSender As String)
      Select Case pSender
        Case "License" : Page.DisplayWindow(New Window(New LicenseConfigurationSheet))
        Case "Server" : Page.DisplayWindow(New Window(New ServerConfigurationSheet))
        Case "DataExchange" : Page.DisplayWindow(New Window(New DataExchangeConfigurationSheet))
        Case "Calendars" : Page.DisplayWindow(New Window(New CalendarsSheet))
        Case "UserDirectories" : Page.DisplayWindow(New Window(New UserDirectoriesSheet))
        Case "IdentityProviders" : Page.DisplayWindow(New Window(New IdentityProvidersSheet))
        Case "EMailServers" : Page.DisplayWindow(New Window(New EMailServersSheet))
        Case "Backup" : Page.DisplayWindow(New Window(New BackupConfigurationSheet))
        ' Deployment is the only case that passes a result callback. When the window hands back a
        ' result, the hosting page is cast to ServicePage and its UpdateUserInterface is rerun.
        Case "Deployment" : Page.DisplayWindow(New Window(New DeploymentConfigurationSheet, Sub(pResult) Page.CastAs(Of ServicePage).UpdateUserInterface()))
      End Select
    End Sub
#End Region
  End Class
End Namespace
