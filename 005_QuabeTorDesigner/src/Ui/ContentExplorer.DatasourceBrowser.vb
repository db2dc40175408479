' Sets up and lays out the data-source browser tab of the content explorer. Initialization
' localizes the filter label and context-menu item texts, gives the four context menus one shared
' font, and shows the new-expression and new-repeater items only when the data context supports
' them. It then fills the tree. Layout places the filter field, its label and the tree inside the
' currently selected tab's client area, with every size scaled through the DPI context.
Namespace Ui
Partial Class ContentExplorer
  Inherits BaseControl

#Region "Variables & Objects"
#End Region
#Region "View"
#Region "Designer generated code"
#End Region

    Private Sub InitializeDatasourceBrowser()
      ' One font instance is created here and assigned to all four context menus further down.
      Dim menuFont As System.Drawing.Font = FontManager.GetNormalUiFont(9.0F, System.Drawing.FontStyle.Regular)
      MainTab_DatasourceBrowserTpg_FilterLbl.Text = QuabeTor.Designer.Runtime.RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.DatasourceBrowser.Filter@]:", New String() {})
      MainTab_DatasourceBrowserTpg_FieldCmn_NewExpressionElementItm.Text = QuabeTor.Designer.Runtime.RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.DatasourceBrowser.FieldCmn.NewExpressionElement@]", New String() {})
      MainTab_DatasourceBrowserTpg_FieldCmn_NewRepeaterElementItm.Text = QuabeTor.Designer.Runtime.RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.DatasourceBrowser.FieldCmn.NewRepeaterElement@]", New String() {})
      MainTab_DatasourceBrowserTpg_ContainerCmn_NewChartElementItm.Text = QuabeTor.Designer.Runtime.RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.DatasourceBrowser.ContainerCmn.NewChartElement@]", New String() {})
      MainTab_DatasourceBrowserTpg_ContainerCmn_NewExpressionElementWithObjectTitleItm.Text = QuabeTor.Designer.Runtime.RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.DatasourceBrowser.ContainerCmn.NewExpressionElementWithObjectTitle@]", New String() {})
      MainTab_DatasourceBrowserTpg_ObjectCmn_NewChartElementItm.Text = QuabeTor.Designer.Runtime.RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.DatasourceBrowser.ObjectCmn.NewChartElement@]", New String() {})
      MainTab_DatasourceBrowserTpg_ObjectCmn_NewTableElementItm.Text = QuabeTor.Designer.Runtime.RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.DatasourceBrowser.ObjectCmn.NewTableElement@]", New String() {})
      MainTab_DatasourceBrowserTpg_ObjectCmn_NewExpressionElementWithObjectTitleItm.Text = QuabeTor.Designer.Runtime.RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.DatasourceBrowser.ObjectCmn.NewExpressionElementWithObjectTitle@]", New String() {})
      MainTab_DatasourceBrowserTpg_VariableCmn_NewExpressionElementItm.Text = QuabeTor.Designer.Runtime.RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.DatasourceBrowser.VariableCmn.NewExpressionElement@]", New String() {})
      MainTab_DatasourceBrowserTpg_FieldCmn.Font = menuFont
      ' The same support check also decides whether the variable menu's new-expression item is
      ' shown.
      MainTab_DatasourceBrowserTpg_FieldCmn_NewExpressionElementItm.Visible = QuabeTor.Designer.Data.DataContext.SupportsExpressionElements()
      MainTab_DatasourceBrowserTpg_FieldCmn_NewRepeaterElementItm.Visible = QuabeTor.Designer.Data.DataContext.SupportsRepeaterElements()
      MainTab_DatasourceBrowserTpg_ContainerCmn.Font = menuFont
      MainTab_DatasourceBrowserTpg_ObjectCmn.Font = menuFont
      MainTab_DatasourceBrowserTpg_VariableCmn.Font = menuFont
      MainTab_DatasourceBrowserTpg_VariableCmn_NewExpressionElementItm.Visible = QuabeTor.Designer.Data.DataContext.SupportsExpressionElements()
      ' The tree is filled last, once the menus and their items are configured.
      ReloadDatasourceBrowserTreeView()
    End Sub

    Private Sub PerformDatasourceBrowserLayouting()
      With MainTab_DatasourceBrowserTpg_FilterFld
        ' With a client width of 300 at scale 1, the field is 220 wide and its Left is 300 - 220 -
        ' 10 = 70. This leaves a right margin equal to its top margin of 10.
        .Width = MainTab.SelectedTab.ClientRectangle.Width - Me.DpiContext.Scale(80.0F)
        .Height = Me.DpiContext.Scale(27.0F)
        .Top = Me.DpiContext.Scale(10.0F)
        .Left = MainTab.SelectedTab.ClientRectangle.Width - .Width - .Top
        ' Runs only after the bounds are set, so the field lays out its contents at the new size.
        .PerformLayouting()
      End With
      With MainTab_DatasourceBrowserTpg_FilterLbl
        .Width = Me.DpiContext.Scale(60.0F)
        .Height = Me.DpiContext.Scale(17.0F)
        ' Moves the label 3 scaled units below the field's top. At scale 1 the label spans x 5 to
        ' 65, which leaves a 5 px gap before the field starts at 70.
        .Top = MainTab_DatasourceBrowserTpg_FilterFld.Top + Me.DpiContext.Scale(3.0F)
        .Left = Me.DpiContext.Scale(5.0F)
      End With
      With MainTab_DatasourceBrowserTpg_ContentTvw
        ' At scale 1 the tree starts at 10 + 27 + 10 = 47 and fills the rest of the tab's width
        ' and height.
        .Top = MainTab_DatasourceBrowserTpg_FilterFld.Bottom + Me.DpiContext.Scale(10.0F)
        .Left = 0
        .Width = MainTab.SelectedTab.ClientRectangle.Width
        .Height = MainTab.SelectedTab.ClientRectangle.Height - .Top
      End With
    End Sub
#End Region
End Class
End Namespace
