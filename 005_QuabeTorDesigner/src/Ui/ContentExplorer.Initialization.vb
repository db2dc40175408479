' Sets up and lays out the two-tab explorer panel, with a report tab and a datasource browser tab.
' Initialize stores the editor host, gives the tabs localized captions and then runs the report
' and datasource browser initializers. PerformLayouting sizes the shared frame, title and tab
' strip from the current client area and DPI scale before handing off to each tab's own layout.
' ReloadData refreshes both tabs' tree views.
Imports System.ComponentModel
Imports QuabeTor.Common
Imports QuabeTor.Component
Imports QuabeTor.ComponentModel
Imports QuabeTor.Designer.Drawing
Imports QuabeTor.Designer.Runtime

Namespace Ui
Partial Class ContentExplorer
  Inherits BaseControl

  ''' <summary>
  ''' Only this node's setter is private, so code outside the class can read it but cannot replace
  ''' it.
  ''' </summary>
  Friend Property ReportTreeViewReportNode As TreeNode
    Get
      Return m_ReportTreeViewReportNode
    End Get
    Private Set(value As TreeNode)
      m_ReportTreeViewReportNode = value
    End Set
  End Property

  Friend Property ReportTreeViewParametersFolderNode As TreeNode
    Get
      Return m_ReportTreeViewParametersFolderNode
    End Get
    Set(value As TreeNode)
      m_ReportTreeViewParametersFolderNode = value
    End Set
  End Property

  Friend Property ReportTreeViewModulesFolderNode As TreeNode
    Get
      Return m_ReportTreeViewModulesFolderNode
    End Get
    Set(value As TreeNode)
      m_ReportTreeViewModulesFolderNode = value
    End Set
  End Property

  Friend Property ReportTreeViewTemplatesFolderNode As TreeNode
    Get
      Return m_ReportTreeViewTemplatesFolderNode
    End Get
    Set(value As TreeNode)
      m_ReportTreeViewTemplatesFolderNode = value
    End Set
  End Property

  Friend Property ReportTreeViewElementsFolderNode As TreeNode
    Get
      Return m_ReportTreeViewElementsFolderNode
    End Get
    Set(value As TreeNode)
      m_ReportTreeViewElementsFolderNode = value
    End Set
  End Property

  Private Property ActiveReportPropertyGrid As PropertyGrid

  Private Property SuppressFocusFirstPropertyGridEditor As Boolean

  Private Property ContentEditorHost As ContentEditorHost

  ''' <summary>
  '''  Initialize designer ressources
  ''' </summary>
  Friend Sub Initialize(pContentEditorHost As ContentEditorHost)
    ' The host is stored before either tab initializer runs.
    Me.ContentEditorHost = pContentEditorHost

    MainTab_ReportTpg.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report@]")
    MainTab_DatasourceBrowserTpg.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.DatasourceBrowser@]")

    InitializeReport()
    InitializeDatasourceBrowser()
  End Sub

  Friend Sub PerformLayouting()
    With ContainerPnl
      .Top = DpiContext.Scale(1)
      .Left = DpiContext.Scale(1)
      ' The panel is inset by one scaled pixel on each side, so a 300-pixel client width at scale
      ' 1 gives 298.
      .Width = ClientRectangle.Width - 2 * .Left
      .Height = ClientRectangle.Height - 2 * .Top
    End With

    With TitleLbl
      .Top = 0
      .Left = 0
      .Width = ContainerPnl.Width - 2 * .Left
      .Height = DpiContext.Scale(25)
      .Font = FontManager.GetNormalUiFont(9.75F, FontStyle.Bold)
      .ForeColor = UiSupporter.ThemeAreaTextColor
      .BackColor = UiSupporter.ThemeAreaBackgroundColor
    End With

    With ImagesIlt
      ' Clearing first makes repeated layout passes rebuild the list at the current scaled size
      ' rather than adding the keyed images again.
      .Images.Clear()
      .ImageSize = New Size(DpiContext.Scale(16), DpiContext.Scale(16))
      .Images.Add("Image.Report.016", My.Resources.Image_Report_016)
      .Images.Add("Image.Datasource.016", My.Resources.Image_Datasource_016)
    End With

    With MainTab
      .Font = DpiContext.Scale(FontManager.GetNormalUiFont(9.0F, FontStyle.Regular))
      .Top = TitleLbl.Bottom
      .Left = DpiContext.Scale(-4)
      ' With Left at -4 and the width 8 larger, the tab control reaches 4 scaled pixels past the
      ' title on both sides.
      .Width = TitleLbl.Width + DpiContext.Scale(8)
      ' The height is the panel's client height below the title plus 3 scaled pixels.
      .Height = ContainerPnl.ClientRectangle.Height - .Top + DpiContext.Scale(3)
      .ItemSize = New Size(DpiContext.Scale(70), DpiContext.Scale(25))
      .ImageList = ImagesIlt
    End With

    PerformReportLayouting()
    PerformDatasourceBrowserLayouting()
  End Sub

  Friend Sub ReloadData()
    ReloadReportTreeView()
    ReloadDatasourceBrowserTreeView()
  End Sub

End Class
End Namespace
