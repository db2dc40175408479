' Drives the report tab of the content explorer. It localizes and configures the report context
' menus, lays out the filter field and tree, saves pending edits, and rebuilds the report tree.
' InitializeReport sets menu texts, fonts and visibility from what DataContext and the report
' support, restores the content panel height, initializes every report property grid, and ends by
' calling ReloadReportTreeView. ReloadReportTreeView stores the root and folder nodes in the
' ReportTreeView*Node fields, which the per-folder reload methods then fill. Work that reads or
' writes DataContext runs inside a lock from DataContext.CreateLock.
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
  Partial Friend Class ContentExplorer
    Inherits BaseControl

    ' *** METHODS ***
    Private Function GetValidReportElementCode(pValue As String) As String
      ' Builds an element code by keeping, in their original order, underscores, letters in the
      ' ranges a–z and A–Z, and digits 0–9. Every other character is dropped, so "_1-2 3" becomes
      ' "_123". An empty input, or one with no allowed character, returns an empty string.
      Dim Result As String = String.Empty
      For Each C As Char In pValue
        ' Underscore is appended and the range checks are skipped for it.
        If C = "_"c Then
          Result &= "_"
          Continue For
        End If
        If C >= "a" AndAlso C <= "z" Then Result &= CStr(C)
        If C >= "A" AndAlso C <= "Z" Then Result &= CStr(C)
        If C >= "0"c AndAlso C <= "9"c Then Result &= CStr(C)
      Next
      Return Result
    End Function
    Private Sub InitializeReport()
      ' One font instance is created here and assigned to all report context menus below, so they
      ' share the same size and style.
      Dim MenuItemFont = FontManager.GetNormalUiFont(9.0F, FontStyle.Regular)
      ' The lock is held for the whole initialization, including the tree rebuild at the end, so
      ' every capability and report read comes from the same DataContext state.
      Using DataContext.CreateLock
        ' Each menu text comes from a localization key. The ellipsis on the export and import
        ' items is appended outside the key, so translations do not include it.
        MainTab_ReportTpg_ContentPnl_FilterLbl.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.Filter@]:")
        MainTab_ReportTpg_ParameterCmn_DeleteParameterItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ParameterCmn.DeleteParameter@]")
        MainTab_ReportTpg_ParametersCmn_NewParameterItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ParametersCmn.NewParameter@]")
        MainTab_ReportTpg_ElementCmn_CreateCopyItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ElementCmn.CreateCopy@]")
        MainTab_ReportTpg_ElementCmn_DeleteElementItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ElementCmn.DeleteElement@]")
        MainTab_ReportTpg_ElementsCmn_NewChartElementItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ElementsCmn.NewChartElement@]")
        MainTab_ReportTpg_ElementsCmn_NewConditionElementItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ElementsCmn.NewConditionElement@]")
        MainTab_ReportTpg_ElementsCmn_NewExpressionElementItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ElementsCmn.NewExpressionElement@]")
        MainTab_ReportTpg_ElementsCmn_NewHyperlinkElementItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ElementsCmn.NewHyperlinkElement@]")
        MainTab_ReportTpg_ElementsCmn_NewImageElementItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ElementsCmn.NewImageElement@]")
        MainTab_ReportTpg_ElementsCmn_NewRepeaterElementItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ElementsCmn.NewRepeaterElement@]")
        MainTab_ReportTpg_ElementsCmn_NewTableElementItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ElementsCmn.NewTableElement@]")
        MainTab_ReportTpg_ElementsCmn_NewElementGroupItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ElementsCmn.NewElementGroup@]")
        MainTab_ReportTpg_ReportElementGroupCmn_NewChartElementItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ReportElementGroupCmn.NewChartElement@]")
        MainTab_ReportTpg_ModuleCmn_DeleteModuleItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ModuleCmn.DeleteModule@]")
        MainTab_ReportTpg_ModulesCmn_NewModuleItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ModulesCmn.NewModule@]")
        MainTab_ReportTpg_ReportElementGroupCmn_NewConditionElementItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ReportElementGroupCmn.NewConditionElement@]")
        MainTab_ReportTpg_ReportElementGroupCmn_NewExpressionElementItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ReportElementGroupCmn.NewExpressionElement@]")
        MainTab_ReportTpg_ReportElementGroupCmn_NewHyperlinkElementItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ReportElementGroupCmn.NewHyperlinkElement@]")
        MainTab_ReportTpg_ReportElementGroupCmn_NewImageElementItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ReportElementGroupCmn.NewImageElement@]")
        MainTab_ReportTpg_ReportElementGroupCmn_NewRepeaterElementItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ReportElementGroupCmn.NewRepeaterElement@]")
        MainTab_ReportTpg_ReportElementGroupCmn_NewTableElementItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ReportElementGroupCmn.NewTableElement@]")
        MainTab_ReportTpg_ReportElementGroupCmn_DeleteElementGroupItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ReportElementGroupCmn.DeleteElementGroup@]")
        MainTab_ReportTpg_TemplateCmn_CreateCopyItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.TemplateCmn.CreateCopy@]")
        MainTab_ReportTpg_TemplateCmn_ExportTemplateItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.TemplateCmn.ExportTemplate@]...")
        MainTab_ReportTpg_TemplateCmn_DeleteTemplateItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.TemplateCmn.DeleteTemplate@]")
        MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelPreviewItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.TemplateCmn.CreateMicrosoftExcelPreview@]")
        MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelWithMacrosPreviewItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.TemplateCmn.CreateMicrosoftExcelWithMacrosPreview@]")
        MainTab_ReportTpg_TemplateCmn_CreateMicrosoftPowerPointPreviewItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.TemplateCmn.CreateMicrosoftPowerPointPreview@]")
        MainTab_ReportTpg_TemplateCmn_CreateMicrosoftWordPreviewItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.TemplateCmn.CreateMicrosoftWordPreview@]")
        MainTab_ReportTpg_TemplateCmn_CreateHtmlPreviewItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.TemplateCmn.CreateHtmlPreview@]")
        MainTab_ReportTpg_TemplateCmn_CreateAdobePdfPreviewItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.TemplateCmn.CreateAdobePdfPreview@]")
        MainTab_ReportTpg_TemplateCmn_CreateCsvPreviewItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.TemplateCmn.CreateCsvPreview@]")
        MainTab_ReportTpg_TemplateCmn_CreateXmlPreviewItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.TemplateCmn.CreateXmlPreview@]")
        MainTab_ReportTpg_TemplatesCmn_NewTemplateItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.TemplatesCmn.NewTemplate@]")
        MainTab_ReportTpg_TemplatesCmn_ImportTemplateItm.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.TemplatesCmn.ImportTemplate@]...")
        MainTab_ReportTpg_PropertyGridPlaceholderLbl.Text = RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.PropertyGridPlaceholder@]")
        ' The delete-parameter item gets the font directly. The other menus get it at menu level.
        MainTab_ReportTpg_ParameterCmn_DeleteParameterItm.Font = MenuItemFont
        MainTab_ReportTpg_ParametersCmn.Font = MenuItemFont
        MainTab_ReportTpg_ElementCmn.Font = MenuItemFont
        MainTab_ReportTpg_ElementsCmn.Font = MenuItemFont
        ' Element-creation items appear only for element kinds DataContext reports as supported.
        ' The same seven checks are repeated for the element-group menu so both menus offer the
        ' same kinds.
        MainTab_ReportTpg_ElementsCmn_NewChartElementItm.Visible = DataContext.SupportsChartElements()
        MainTab_ReportTpg_ElementsCmn_NewTableElementItm.Visible = DataContext.SupportsTableElements()
        MainTab_ReportTpg_ElementsCmn_NewImageElementItm.Visible = DataContext.SupportsImageElements()
        MainTab_ReportTpg_ElementsCmn_NewExpressionElementItm.Visible = DataContext.SupportsExpressionElements()
        MainTab_ReportTpg_ElementsCmn_NewHyperlinkElementItm.Visible = DataContext.SupportsHyperlinkElements()
        MainTab_ReportTpg_ElementsCmn_NewConditionElementItm.Visible = DataContext.SupportsConditionElements()
        MainTab_ReportTpg_ElementsCmn_NewRepeaterElementItm.Visible = DataContext.SupportsRepeaterElements()
        MainTab_ReportTpg_ModuleCmn.Font = MenuItemFont
        MainTab_ReportTpg_ModulesCmn.Font = MenuItemFont
        MainTab_ReportTpg_ReportElementGroupCmn.Font = MenuItemFont
        MainTab_ReportTpg_ReportElementGroupCmn_NewChartElementItm.Visible = DataContext.SupportsChartElements()
        MainTab_ReportTpg_ReportElementGroupCmn_NewTableElementItm.Visible = DataContext.SupportsTableElements()
        MainTab_ReportTpg_ReportElementGroupCmn_NewImageElementItm.Visible = DataContext.SupportsImageElements()
        MainTab_ReportTpg_ReportElementGroupCmn_NewExpressionElementItm.Visible = DataContext.SupportsExpressionElements()
        MainTab_ReportTpg_ReportElementGroupCmn_NewHyperlinkElementItm.Visible = DataContext.SupportsHyperlinkElements()
        MainTab_ReportTpg_ReportElementGroupCmn_NewConditionElementItm.Visible = DataContext.SupportsConditionElements()
        MainTab_ReportTpg_ReportElementGroupCmn_NewRepeaterElementItm.Visible = DataContext.SupportsRepeaterElements()
        MainTab_ReportTpg_TemplateCmn.Font = MenuItemFont
        ' A preview item is shown only when the report's supported file types contain its format.
        ' GetSupportedFileTypes is called again for each of the eight items.
        MainTab_ReportTpg_TemplateCmn_CreateAdobePdfPreviewItm.Visible = DataContext.Report.GetSupportedFileTypes().Contains(FileType.AdobePdfDocument)
        MainTab_ReportTpg_TemplateCmn_CreateHtmlPreviewItm.Visible = DataContext.Report.GetSupportedFileTypes().Contains(FileType.HtmlDocument)
        MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelPreviewItm.Visible = DataContext.Report.GetSupportedFileTypes().Contains(FileType.MicrosoftExcelWorkbook)
        MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelWithMacrosPreviewItm.Visible = DataContext.Report.GetSupportedFileTypes().Contains(FileType.MicrosoftExcelMacroEnabledWorkbook)
        MainTab_ReportTpg_TemplateCmn_CreateMicrosoftPowerPointPreviewItm.Visible = DataContext.Report.GetSupportedFileTypes().Contains(FileType.MicrosoftPowerPointPresentation)
        MainTab_ReportTpg_TemplateCmn_CreateMicrosoftWordPreviewItm.Visible = DataContext.Report.GetSupportedFileTypes().Contains(FileType.MicrosoftWordDocument)
        MainTab_ReportTpg_TemplateCmn_CreateCsvPreviewItm.Visible = DataContext.Report.GetSupportedFileTypes().Contains(FileType.CsvFile)
        MainTab_ReportTpg_TemplateCmn_CreateXmlPreviewItm.Visible = DataContext.Report.GetSupportedFileTypes().Contains(FileType.XmlFile)
        ' The new-template item's icon follows the concrete type of TemplateBasedReport. A type
        ' not listed keeps the item's existing image. The Excel case appends "..." to the text
        ' localized earlier, so this block must run after that text is set.
        If DataContext.SupportsTemplates() Then
          Select Case DataContext.TemplateBasedReport.GetType()
            Case GetType(CsvReportStructure) : MainTab_ReportTpg_TemplatesCmn_NewTemplateItm.Image = My.Resources.Image_Csv_016
            Case GetType(HtmlReportStructure) : MainTab_ReportTpg_TemplatesCmn_NewTemplateItm.Image = My.Resources.Image_HtmlPage_016
            Case GetType(MicrosoftExcelReportStructure) : MainTab_ReportTpg_TemplatesCmn_NewTemplateItm.Text &= "..." : MainTab_ReportTpg_TemplatesCmn_NewTemplateItm.Image = My.Resources.Image_MicrosoftExcel_016
            Case GetType(MicrosoftWordReportStructure) : MainTab_ReportTpg_TemplatesCmn_NewTemplateItm.Image = My.Resources.Image_MicrosoftWord_016
            Case GetType(MicrosoftPowerPointReportStructure) : MainTab_ReportTpg_TemplatesCmn_NewTemplateItm.Image = My.Resources.Image_MicrosoftPowerPoint_016
            Case GetType(XmlReportStructure) : MainTab_ReportTpg_TemplatesCmn_NewTemplateItm.Image = My.Resources.Image_Xml_016
          End Select
        End If
        MainTab_ReportTpg_TemplatesCmn.Font = MenuItemFont
        ' Restores the saved tree panel height, which is kept in unscaled units and scaled for the
        ' current DPI. With no saved value, the default is half the selected tab's client height
        ' (e.g. 600 gives 300). That default is passed through Unscale so it is in the same units
        ' as a stored value before Scale is applied.
        MainTab_ReportTpg_ContentPnl.Height = DpiContext.Scale(UiLayout.GetSetting(Of Integer)("ContentExplorer.ReportTreeHeight", CInt(DpiContext.Unscale(CSng(CDec(MainTab.SelectedTab.ClientRectangle.Height) * 0.5D)))))
        ' Every report property grid is initialized before the tree is rebuilt and its root node
        ' selected.
        For Each P As PropertyGrid In GetAllReportPropertyGrids()
          P.Initialize()
        Next
        ' Rebuilds the tree while the lock is still held.
        ReloadReportTreeView()
      End Using
    End Sub
    ''' <summary>
    ''' Positions the filter row and sizes the tree to the current tab width and panel height, then
    ''' lets each property grid lay itself out.
    ''' </summary>
    Private Sub PerformReportLayouting()
      With MainTab_ReportTpg_ContentPnl_FilterFld
        ' The filter field takes the tab width minus 80 scaled units, leaving room for the label
        ' on its left.
        .Width = MainTab.SelectedTab.ClientRectangle.Width - DpiContext.Scale(80.0F)
        .Height = DpiContext.Scale(27.0F)
        .Top = DpiContext.Scale(10.0F)
        ' Left is set so the right margin equals the top margin. With scale 1 and a 400-wide tab,
        ' width is 320 and Left is 400 - 320 - 10 = 70.
        .Left = MainTab.SelectedTab.ClientRectangle.Width - .Width - .Top
        .PerformLayouting()
      End With
      With MainTab_ReportTpg_ContentPnl_FilterLbl
        .Width = DpiContext.Scale(60.0F)
        .Height = DpiContext.Scale(17.0F)
        ' The label sits 3 units below the field's top so its text lines up with the field's text.
        ' At scale 1 it spans 5 to 65, left of the field at 70.
        .Top = MainTab_ReportTpg_ContentPnl_FilterFld.Top + DpiContext.Scale(3.0F)
        .Left = DpiContext.Scale(5.0F)
      End With
      ' The tree fills what remains of the panel below the filter field, less a 10-unit gap. With
      ' scale 1 and a 300-high panel: 300 - 37 - 10 = 253. Only its height is set here.
      MainTab_ReportTpg_ContentTvw.Height = MainTab_ReportTpg_ContentPnl.Height - MainTab_ReportTpg_ContentPnl_FilterFld.Bottom - DpiContext.Scale(10.0F)
      ' Each report property grid recomputes its own layout after the tree is sized.
      For Each P As PropertyGrid In GetAllReportPropertyGrids()
        P.PerformLayouting()
      Next
    End Sub
    ''' <summary>
    ''' Returns the result of ContentEditorHost.Save. Inside the lock, the active property grid
    ''' first writes its pending values into its entity, so the host saves them too. With no active
    ''' grid, that step is skipped.
    ''' </summary>
    Friend Function SaveReport() As Boolean
      Using DataContext.CreateLock()
        ActiveReportPropertyGrid?.SaveEntity()
        SaveReport = ContentEditorHost.Save()
      End Using
    End Function
    ''' <summary>
    ''' Rebuilds the whole report tree from DataContext. It creates a root node for the report and
    ''' folder nodes for parameters and modules, plus templates and elements only when templates are
    ''' supported. Each folder's children are filled by its own reload method.
    ''' </summary>
    Private Sub ReloadReportTreeView()
      With MainTab_ReportTpg_ContentTvw
        ' The update context batches the changes: the tree is cleared and refilled within a single
        ' update.
        Using .CreateUpdateContext()
          .Nodes.Clear()
          ' Clearing the filter value leaves the rebuilt tree unfiltered.
          MainTab_ReportTpg_ContentPnl_FilterFld.Value = String.Empty
          ReportTreeViewReportNode = New TreeNode()
          With ReportTreeViewReportNode
            ' The root node's Tag holds the report itself, while the folder nodes below get no
            ' Tag. Node texts use bold markup.
            .Tag = DataContext.Report
            .Text = $"<b>{DataContext.Report.Name}</b>"
            .Image = My.Resources.Image_Report_016
            .Expanded = True
            MainTab_ReportTpg_ContentTvw.Nodes.Add(ReportTreeViewReportNode)
          End With
          ReportTreeViewParametersFolderNode = New TreeNode()
          With ReportTreeViewParametersFolderNode
            .Text = $"<b>{RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ContentTvw.ParametersNode.Title@]")}</b>"
            .Image = My.Resources.Image_Folder_016
          End With
          ' Each folder is attached to the root and expanded before its reload method runs, so the
          ' reload can add children to a node already in the tree.
          ReportTreeViewReportNode.Nodes.Add(ReportTreeViewParametersFolderNode)
          ReportTreeViewParametersFolderNode.Expanded = True
          ReloadReportTreeViewParameters()
          ReportTreeViewModulesFolderNode = New TreeNode()
          With ReportTreeViewModulesFolderNode
            .Text = $"<b>{RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ContentTvw.ModulesNode.Title@]")}</b>"
            .Image = My.Resources.Image_Folder_016
          End With
          ReportTreeViewReportNode.Nodes.Add(ReportTreeViewModulesFolderNode)
          ReportTreeViewModulesFolderNode.Expanded = True
          ReloadReportTreeViewModules()
          ' When templates are not supported, no templates or elements folder is built, and those
          ' two node fields are not reassigned by this reload.
          If DataContext.SupportsTemplates() Then
            ReportTreeViewTemplatesFolderNode = New TreeNode()
            With ReportTreeViewTemplatesFolderNode
              .Text = $"<b>{RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ContentTvw.TemplatesNode.Title@]")}</b>"
              .Image = My.Resources.Image_Folder_016
            End With
            ReportTreeViewReportNode.Nodes.Add(ReportTreeViewTemplatesFolderNode)
            ReportTreeViewTemplatesFolderNode.Expanded = True
            ReloadReportTreeViewTemplates()
            ReportTreeViewElementsFolderNode = New TreeNode()
            With ReportTreeViewElementsFolderNode
              .Text = $"<b>{RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.Report.ContentTvw.ElementsNode.Title@]")}</b>"
              .Image = My.Resources.Image_Folder_016
            End With
            ReportTreeViewReportNode.Nodes.Add(ReportTreeViewElementsFolderNode)
            ReportTreeViewElementsFolderNode.Expanded = True
            ReloadReportTreeViewElements()
          End If
        End Using
        ' The root node is selected after the update context has ended, once the rebuilt tree is
        ' complete.
        MainTab_ReportTpg_ContentTvw.SelectedNode = ReportTreeViewReportNode
      End With
    End Sub
  End Class
End Namespace
