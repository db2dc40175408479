' Shows the user preferences as one page holding a tile grid; clicking a tile opens the matching
' sheet in a new window. The only tile is change password, and it is added just for users with
' custom credentials, so for other users the grid row stays empty.
Imports QuabeTor.Server.Web

Namespace Ui
  Friend Class UserPreferencesSheet
    Inherits PageSheet

#Region "Controls"

    Private WithEvents OverviewPage_Grid As New TileGrid

#End Region

#Region "Construction"

    Friend Sub New()
      MyBase.New(Symbol.UserPreferences, "[@Core.Ui.UserPreferencesSheet.Title@]")
      With Me.Pages.AddItem(New Sheet.SheetPage("[@Core.Ui.UserPreferencesSheet.OverviewPage.Title@]")).Components
        With Me.OverviewPage_Grid
          .Width = ComponentLength.FromPercentage(100)
          .Height = ComponentLength.FromPercentage(100)
          ' Padding of 50 pixels on each side.
          .CustomCssStyleProperties.AddItems(
          {
            CssStylePaddingTopProperty.FromPixels(50),
            CssStylePaddingBottomProperty.FromPixels(50),
            CssStylePaddingLeftProperty.FromPixels(50),
            CssStylePaddingRightProperty.FromPixels(50)
          })
          With .Rows.AddItem(New TileGrid.TileGridRow)
            If (Services.ServiceRequestContext.User.HasCustomCredentials) Then .Cells.Add(New TileGrid.TileGridCell("ChangePassword", Symbol.Key, "[@Core.Ui.UserPreferencesSheet.OverviewPage.Tiles.ChangePassword.Caption@]"))
          End With
        End With
        .Add(Me.OverviewPage_Grid)
        ' The handler receives the tile key given to TileGridCell, here ChangePassword.
        AddHandler Me.OverviewPage_Grid.CellClicked, AddressOf Me.GeneralPage_Grid_CellClicked
      End With
      MyBase.SelectedPage = MyBase.Pages.First

    End Sub

#End Region

#Region "Methods"

    Private Sub GeneralPage_Grid_CellClicked(ByVal pSender As String)
      Select Case pSender
        ' Other keys are ignored.
        Case "ChangePassword"
          MyBase.Page.DisplayWindow(New Window(New ChangePasswordSheet))
      End Select
    End Sub

#End Region

  End Class
End Namespace
