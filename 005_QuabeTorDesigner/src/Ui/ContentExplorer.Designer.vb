Imports QuabeTor.Designer.Controls
Imports QuabeTor.Designer.Controls.ContextMenus
Namespace Ui
Partial Class ContentExplorer
    Inherits QuabeTor.Designer.Ui.BaseControl

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ContentExplorer))
        Me.TitleLbl = New Label()
        Me.ContainerPnl = New Panel()
        Me.MainTab = New TabControl()
        Me.MainTab_ReportTpg = New TabPage()
        Me.MainTab_ReportTpg_VerticalSpt = New Splitter()
        Me.MainTab_ReportTpg_PropertyGridPnl = New Panel()
        Me.MainTab_ReportTpg_PropertyGridPlaceholderLbl = New Label()
        Me.MainTab_ReportTpg_HyperlinkReportElementPropertyGrd = New HyperlinkReportElementPropertyGrid()
        Me.MainTab_ReportTpg_ReportPropertyGrd = New ReportPropertyGrid()
        Me.MainTab_ReportTpg_ReportTemplatePropertyGrd = New ReportTemplatePropertyGrid()
        Me.MainTab_ReportTpg_ConditionReportElementPropertyGrd = New ConditionReportElementPropertyGrid()
        Me.MainTab_ReportTpg_ParameterPropertyGrd = New ParameterPropertyGrid()
        Me.MainTab_ReportTpg_LocalModulePropertyGrd = New LocalModulePropertyGrid()
        Me.MainTab_ReportTpg_ChartReportElementPropertyGrd = New ChartReportElementPropertyGrid()
        Me.MainTab_ReportTpg_RepeaterReportElementPropertyGrd = New RepeaterReportElementPropertyGrid()
        Me.MainTab_ReportTpg_ExpressionReportElementPropertyGrd = New ExpressionReportElementPropertyGrid()
        Me.MainTab_ReportTpg_ReportElementGroupPropertyGrd = New ReportElementGroupPropertyGrid()
        Me.MainTab_ReportTpg_ImageReportElementPropertyGrd = New ImageReportElementPropertyGrid()
        Me.MainTab_ReportTpg_TableReportElementPropertyGrd = New TableReportElementPropertyGrid()
        Me.MainTab_ReportTpg_ContentPnl = New Panel()
        Me.MainTab_ReportTpg_ContentPnl_FilterLbl = New Label()
        Me.MainTab_ReportTpg_ContentPnl_FilterFld = New TextField()
        Me.MainTab_ReportTpg_ContentTvw = New TreeView()
        Me.MainTab_DatasourceBrowserTpg = New TabPage()
        Me.MainTab_DatasourceBrowserTpg_ContentTvw = New TreeView()
        Me.MainTab_DatasourceBrowserTpg_FilterLbl = New Label()
        Me.MainTab_DatasourceBrowserTpg_FilterFld = New TextField()
        Me.ImagesIlt = New ImageList(Me.components)
        Me.MainTab_ReportTpg_TemplatesCmn = New ContextMenu(Me.components)
        Me.MainTab_ReportTpg_TemplatesCmn_NewTemplateItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_TemplatesCmn_ImportTemplateItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ParametersCmn = New ContextMenu(Me.components)
        Me.MainTab_ReportTpg_ParametersCmn_NewParameterItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ElementsCmn = New ContextMenu(Me.components)
        Me.MainTab_ReportTpg_ElementsCmn_NewChartElementItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ElementsCmn_NewTableElementItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ElementsCmn_NewImageElementItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ElementsCmn_NewExpressionElementItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ElementsCmn_NewHyperlinkElementItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ElementsCmn_NewConditionElementItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ElementsCmn_NewRepeaterElementItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ElementsCmn_Separator1Itm = New ToolStripSeparator()
        Me.MainTab_ReportTpg_ElementsCmn_NewElementGroupItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ReportElementGroupCmn = New ContextMenu(Me.components)
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewChartElementItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewTableElementItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewImageElementItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewExpressionElementItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewHyperlinkElementItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewConditionElementItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewRepeaterElementItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ReportElementGroupCmn_Separator1Itm = New ToolStripSeparator()
        Me.MainTab_ReportTpg_ReportElementGroupCmn_DeleteElementGroupItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ElementCmn = New ContextMenu(Me.components)
        Me.MainTab_ReportTpg_ElementCmn_CreateCopyItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ElementCmn_DeleteElementItm = New ToolStripMenuItem()
        Me.MainTab_DatasourceBrowserTpg_FieldCmn = New ContextMenu(Me.components)
        Me.MainTab_DatasourceBrowserTpg_FieldCmn_NewExpressionElementItm = New ToolStripMenuItem()
        Me.MainTab_DatasourceBrowserTpg_FieldCmn_NewRepeaterElementItm = New ToolStripMenuItem()
        Me.MainTab_DatasourceBrowserTpg_VariableCmn = New ContextMenu(Me.components)
        Me.MainTab_DatasourceBrowserTpg_VariableCmn_NewExpressionElementItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_TemplateCmn = New ContextMenu(Me.components)
        Me.MainTab_ReportTpg_TemplateCmn_CreateCopyItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_TemplateCmn_ExportTemplateItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_TemplateCmn_DeleteTemplateItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_TemplateCmn_Separator1Itm = New ToolStripSeparator()
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelPreviewItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelWithMacrosPreviewItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftPowerPointPreviewItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftWordPreviewItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_TemplateCmn_CreateHtmlPreviewItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_TemplateCmn_CreateAdobePdfPreviewItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_TemplateCmn_CreateCsvPreviewItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_TemplateCmn_CreateXmlPreviewItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ModulesCmn = New ContextMenu(Me.components)
        Me.MainTab_ReportTpg_ModulesCmn_NewModuleItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ModuleCmn = New ContextMenu(Me.components)
        Me.MainTab_ReportTpg_ModuleCmn_DeleteModuleItm = New ToolStripMenuItem()
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn = New ContextMenu(Me.components)
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewChartElementItm = New ToolStripMenuItem()
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewTableElementItm = New ToolStripMenuItem()
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewExpressionElementWithObjectTitleItm = New ToolStripMenuItem()
        Me.MainTab_DatasourceBrowserTpg_ContainerCmn = New ContextMenu(Me.components)
        Me.MainTab_DatasourceBrowserTpg_ContainerCmn_NewChartElementItm = New ToolStripMenuItem()
        Me.MainTab_DatasourceBrowserTpg_ContainerCmn_NewExpressionElementWithObjectTitleItm = New ToolStripMenuItem()
        Me.MainTab_ReportTpg_ParameterCmn = New ContextMenu(Me.components)
        Me.MainTab_ReportTpg_ParameterCmn_DeleteParameterItm = New ToolStripMenuItem()
        Me.OpenFileDlg = New OpenFileDialog()
        Me.SaveFileDlg = New SaveFileDialog()
        Me.ContainerPnl.SuspendLayout()
        Me.MainTab.SuspendLayout()
        Me.MainTab_ReportTpg.SuspendLayout()
        Me.MainTab_ReportTpg_PropertyGridPnl.SuspendLayout()
        Me.MainTab_ReportTpg_ContentPnl.SuspendLayout()
        Me.MainTab_DatasourceBrowserTpg.SuspendLayout()
        Me.MainTab_ReportTpg_TemplatesCmn.SuspendLayout()
        Me.MainTab_ReportTpg_ParametersCmn.SuspendLayout()
        Me.MainTab_ReportTpg_ElementsCmn.SuspendLayout()
        Me.MainTab_ReportTpg_ReportElementGroupCmn.SuspendLayout()
        Me.MainTab_ReportTpg_ElementCmn.SuspendLayout()
        Me.MainTab_DatasourceBrowserTpg_FieldCmn.SuspendLayout()
        Me.MainTab_DatasourceBrowserTpg_VariableCmn.SuspendLayout()
        Me.MainTab_ReportTpg_TemplateCmn.SuspendLayout()
        Me.MainTab_ReportTpg_ModulesCmn.SuspendLayout()
        Me.MainTab_ReportTpg_ModuleCmn.SuspendLayout()
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn.SuspendLayout()
        Me.MainTab_DatasourceBrowserTpg_ContainerCmn.SuspendLayout()
        Me.MainTab_ReportTpg_ParameterCmn.SuspendLayout()
        Me.SuspendLayout()
        '
        'TitleLbl
        '
        Me.TitleLbl.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(107, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.TitleLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TitleLbl.ForeColor = System.Drawing.Color.White
        Me.TitleLbl.Location = New System.Drawing.Point(3, 22)
        Me.TitleLbl.Name = "TitleLbl"
        Me.TitleLbl.Size = New System.Drawing.Size(194, 43)
        Me.TitleLbl.TabIndex = 0
        Me.TitleLbl.Text = "CONTENT EXPLORER"
        Me.TitleLbl.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ContainerPnl
        '
        Me.ContainerPnl.BackColor = System.Drawing.SystemColors.Control
        Me.ContainerPnl.Controls.Add(Me.MainTab)
        Me.ContainerPnl.Controls.Add(Me.TitleLbl)
        Me.ContainerPnl.Location = New System.Drawing.Point(3, 3)
        Me.ContainerPnl.Name = "ContainerPnl"
        Me.ContainerPnl.Size = New System.Drawing.Size(325, 505)
        Me.ContainerPnl.TabIndex = 2
        '
        'MainTab
        '
        Me.MainTab.Controls.Add(Me.MainTab_ReportTpg)
        Me.MainTab.Controls.Add(Me.MainTab_DatasourceBrowserTpg)
        Me.MainTab.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MainTab.ImageList = Me.ImagesIlt
        Me.MainTab.ItemSize = New System.Drawing.Size(69, 22)
        Me.MainTab.Location = New System.Drawing.Point(6, 86)
        Me.MainTab.Name = "MainTab"
        Me.MainTab.SelectedIndex = 0
        Me.MainTab.Size = New System.Drawing.Size(297, 419)
        Me.MainTab.TabIndex = 2
        '
        'MainTab_ReportTpg
        '
        Me.MainTab_ReportTpg.Controls.Add(Me.MainTab_ReportTpg_VerticalSpt)
        Me.MainTab_ReportTpg.Controls.Add(Me.MainTab_ReportTpg_PropertyGridPnl)
        Me.MainTab_ReportTpg.Controls.Add(Me.MainTab_ReportTpg_ContentPnl)
        Me.MainTab_ReportTpg.ImageKey = "Image.Report.016"
        Me.MainTab_ReportTpg.Location = New System.Drawing.Point(4, 26)
        Me.MainTab_ReportTpg.Name = "MainTab_ReportTpg"
        Me.MainTab_ReportTpg.Size = New System.Drawing.Size(289, 389)
        Me.MainTab_ReportTpg.TabIndex = 0
        Me.MainTab_ReportTpg.Text = "Report"
        Me.MainTab_ReportTpg.UseVisualStyleBackColor = True
        '
        'MainTab_ReportTpg_VerticalSpt
        '
        Me.MainTab_ReportTpg_VerticalSpt.BackColor = System.Drawing.Color.LightGray
        Me.MainTab_ReportTpg_VerticalSpt.Dock = DockStyle.Top
        Me.MainTab_ReportTpg_VerticalSpt.Location = New System.Drawing.Point(0, 319)
        Me.MainTab_ReportTpg_VerticalSpt.Name = "MainTab_ReportTpg_VerticalSpt"
        Me.MainTab_ReportTpg_VerticalSpt.Size = New System.Drawing.Size(289, 5)
        Me.MainTab_ReportTpg_VerticalSpt.TabIndex = 22
        Me.MainTab_ReportTpg_VerticalSpt.TabStop = False
        '
        'MainTab_ReportTpg_PropertyGridPnl
        '
        Me.MainTab_ReportTpg_PropertyGridPnl.Controls.Add(Me.MainTab_ReportTpg_PropertyGridPlaceholderLbl)
        Me.MainTab_ReportTpg_PropertyGridPnl.Controls.Add(Me.MainTab_ReportTpg_HyperlinkReportElementPropertyGrd)
        Me.MainTab_ReportTpg_PropertyGridPnl.Controls.Add(Me.MainTab_ReportTpg_ReportPropertyGrd)
        Me.MainTab_ReportTpg_PropertyGridPnl.Controls.Add(Me.MainTab_ReportTpg_ReportTemplatePropertyGrd)
        Me.MainTab_ReportTpg_PropertyGridPnl.Controls.Add(Me.MainTab_ReportTpg_ConditionReportElementPropertyGrd)
        Me.MainTab_ReportTpg_PropertyGridPnl.Controls.Add(Me.MainTab_ReportTpg_ParameterPropertyGrd)
        Me.MainTab_ReportTpg_PropertyGridPnl.Controls.Add(Me.MainTab_ReportTpg_LocalModulePropertyGrd)
        Me.MainTab_ReportTpg_PropertyGridPnl.Controls.Add(Me.MainTab_ReportTpg_ChartReportElementPropertyGrd)
        Me.MainTab_ReportTpg_PropertyGridPnl.Controls.Add(Me.MainTab_ReportTpg_RepeaterReportElementPropertyGrd)
        Me.MainTab_ReportTpg_PropertyGridPnl.Controls.Add(Me.MainTab_ReportTpg_ExpressionReportElementPropertyGrd)
        Me.MainTab_ReportTpg_PropertyGridPnl.Controls.Add(Me.MainTab_ReportTpg_ReportElementGroupPropertyGrd)
        Me.MainTab_ReportTpg_PropertyGridPnl.Controls.Add(Me.MainTab_ReportTpg_ImageReportElementPropertyGrd)
        Me.MainTab_ReportTpg_PropertyGridPnl.Controls.Add(Me.MainTab_ReportTpg_TableReportElementPropertyGrd)
        Me.MainTab_ReportTpg_PropertyGridPnl.Dock = DockStyle.Fill
        Me.MainTab_ReportTpg_PropertyGridPnl.Location = New System.Drawing.Point(0, 319)
        Me.MainTab_ReportTpg_PropertyGridPnl.Name = "MainTab_ReportTpg_PropertyGridPnl"
        Me.MainTab_ReportTpg_PropertyGridPnl.Size = New System.Drawing.Size(289, 70)
        Me.MainTab_ReportTpg_PropertyGridPnl.TabIndex = 21
        '
        'MainTab_ReportTpg_PropertyGridPlaceholderLbl
        '
        Me.MainTab_ReportTpg_PropertyGridPlaceholderLbl.BackColor = System.Drawing.SystemColors.Control
        Me.MainTab_ReportTpg_PropertyGridPlaceholderLbl.Dock = DockStyle.Fill
        Me.MainTab_ReportTpg_PropertyGridPlaceholderLbl.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MainTab_ReportTpg_PropertyGridPlaceholderLbl.Location = New System.Drawing.Point(0, 0)
        Me.MainTab_ReportTpg_PropertyGridPlaceholderLbl.Name = "MainTab_ReportTpg_PropertyGridPlaceholderLbl"
        Me.MainTab_ReportTpg_PropertyGridPlaceholderLbl.Size = New System.Drawing.Size(289, 70)
        Me.MainTab_ReportTpg_PropertyGridPlaceholderLbl.TabIndex = 7
        Me.MainTab_ReportTpg_PropertyGridPlaceholderLbl.Text = "Please select an object whose properties to display."
        Me.MainTab_ReportTpg_PropertyGridPlaceholderLbl.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'MainTab_ReportTpg_HyperlinkReportElementPropertyGrd
        '
        Me.MainTab_ReportTpg_HyperlinkReportElementPropertyGrd.Dock = DockStyle.Fill
        Me.MainTab_ReportTpg_HyperlinkReportElementPropertyGrd.Location = New System.Drawing.Point(0, 0)
        Me.MainTab_ReportTpg_HyperlinkReportElementPropertyGrd.Name = "MainTab_ReportTpg_HyperlinkReportElementPropertyGrd"
        Me.MainTab_ReportTpg_HyperlinkReportElementPropertyGrd.Size = New System.Drawing.Size(289, 70)
        Me.MainTab_ReportTpg_HyperlinkReportElementPropertyGrd.TabIndex = 20
        '
        'MainTab_ReportTpg_ReportPropertyGrd
        '
        Me.MainTab_ReportTpg_ReportPropertyGrd.Dock = DockStyle.Fill
        Me.MainTab_ReportTpg_ReportPropertyGrd.Location = New System.Drawing.Point(0, 0)
        Me.MainTab_ReportTpg_ReportPropertyGrd.Name = "MainTab_ReportTpg_ReportPropertyGrd"
        Me.MainTab_ReportTpg_ReportPropertyGrd.Size = New System.Drawing.Size(289, 70)
        Me.MainTab_ReportTpg_ReportPropertyGrd.TabIndex = 9
        '
        'MainTab_ReportTpg_ReportTemplatePropertyGrd
        '
        Me.MainTab_ReportTpg_ReportTemplatePropertyGrd.Dock = DockStyle.Fill
        Me.MainTab_ReportTpg_ReportTemplatePropertyGrd.Location = New System.Drawing.Point(0, 0)
        Me.MainTab_ReportTpg_ReportTemplatePropertyGrd.Name = "MainTab_ReportTpg_ReportTemplatePropertyGrd"
        Me.MainTab_ReportTpg_ReportTemplatePropertyGrd.Size = New System.Drawing.Size(289, 70)
        Me.MainTab_ReportTpg_ReportTemplatePropertyGrd.TabIndex = 10
        '
        'MainTab_ReportTpg_ConditionReportElementPropertyGrd
        '
        Me.MainTab_ReportTpg_ConditionReportElementPropertyGrd.Dock = DockStyle.Fill
        Me.MainTab_ReportTpg_ConditionReportElementPropertyGrd.Location = New System.Drawing.Point(0, 0)
        Me.MainTab_ReportTpg_ConditionReportElementPropertyGrd.Name = "MainTab_ReportTpg_ConditionReportElementPropertyGrd"
        Me.MainTab_ReportTpg_ConditionReportElementPropertyGrd.Size = New System.Drawing.Size(289, 70)
        Me.MainTab_ReportTpg_ConditionReportElementPropertyGrd.TabIndex = 19
        '
        'MainTab_ReportTpg_ParameterPropertyGrd
        '
        Me.MainTab_ReportTpg_ParameterPropertyGrd.Dock = DockStyle.Fill
        Me.MainTab_ReportTpg_ParameterPropertyGrd.Location = New System.Drawing.Point(0, 0)
        Me.MainTab_ReportTpg_ParameterPropertyGrd.Name = "MainTab_ReportTpg_ParameterPropertyGrd"
        Me.MainTab_ReportTpg_ParameterPropertyGrd.Size = New System.Drawing.Size(289, 70)
        Me.MainTab_ReportTpg_ParameterPropertyGrd.TabIndex = 11
        '
        'MainTab_ReportTpg_LocalModulePropertyGrd
        '
        Me.MainTab_ReportTpg_LocalModulePropertyGrd.Dock = DockStyle.Fill
        Me.MainTab_ReportTpg_LocalModulePropertyGrd.Location = New System.Drawing.Point(0, 0)
        Me.MainTab_ReportTpg_LocalModulePropertyGrd.Name = "MainTab_ReportTpg_LocalModulePropertyGrd"
        Me.MainTab_ReportTpg_LocalModulePropertyGrd.Size = New System.Drawing.Size(289, 70)
        Me.MainTab_ReportTpg_LocalModulePropertyGrd.TabIndex = 18
        '
        'MainTab_ReportTpg_ChartReportElementPropertyGrd
        '
        Me.MainTab_ReportTpg_ChartReportElementPropertyGrd.Dock = DockStyle.Fill
        Me.MainTab_ReportTpg_ChartReportElementPropertyGrd.Location = New System.Drawing.Point(0, 0)
        Me.MainTab_ReportTpg_ChartReportElementPropertyGrd.Name = "MainTab_ReportTpg_ChartReportElementPropertyGrd"
        Me.MainTab_ReportTpg_ChartReportElementPropertyGrd.Size = New System.Drawing.Size(289, 70)
        Me.MainTab_ReportTpg_ChartReportElementPropertyGrd.TabIndex = 12
        '
        'MainTab_ReportTpg_RepeaterReportElementPropertyGrd
        '
        Me.MainTab_ReportTpg_RepeaterReportElementPropertyGrd.Dock = DockStyle.Fill
        Me.MainTab_ReportTpg_RepeaterReportElementPropertyGrd.Location = New System.Drawing.Point(0, 0)
        Me.MainTab_ReportTpg_RepeaterReportElementPropertyGrd.Name = "MainTab_ReportTpg_RepeaterReportElementPropertyGrd"
        Me.MainTab_ReportTpg_RepeaterReportElementPropertyGrd.Size = New System.Drawing.Size(289, 70)
        Me.MainTab_ReportTpg_RepeaterReportElementPropertyGrd.TabIndex = 17
        '
        'MainTab_ReportTpg_ExpressionReportElementPropertyGrd
        '
        Me.MainTab_ReportTpg_ExpressionReportElementPropertyGrd.Dock = DockStyle.Fill
        Me.MainTab_ReportTpg_ExpressionReportElementPropertyGrd.Location = New System.Drawing.Point(0, 0)
        Me.MainTab_ReportTpg_ExpressionReportElementPropertyGrd.Name = "MainTab_ReportTpg_ExpressionReportElementPropertyGrd"
        Me.MainTab_ReportTpg_ExpressionReportElementPropertyGrd.Size = New System.Drawing.Size(289, 70)
        Me.MainTab_ReportTpg_ExpressionReportElementPropertyGrd.TabIndex = 13
        '
        'MainTab_ReportTpg_ReportElementGroupPropertyGrd
        '
        Me.MainTab_ReportTpg_ReportElementGroupPropertyGrd.Dock = DockStyle.Fill
        Me.MainTab_ReportTpg_ReportElementGroupPropertyGrd.Location = New System.Drawing.Point(0, 0)
        Me.MainTab_ReportTpg_ReportElementGroupPropertyGrd.Name = "MainTab_ReportTpg_ReportElementGroupPropertyGrd"
        Me.MainTab_ReportTpg_ReportElementGroupPropertyGrd.Size = New System.Drawing.Size(289, 70)
        Me.MainTab_ReportTpg_ReportElementGroupPropertyGrd.TabIndex = 16
        '
        'MainTab_ReportTpg_ImageReportElementPropertyGrd
        '
        Me.MainTab_ReportTpg_ImageReportElementPropertyGrd.Dock = DockStyle.Fill
        Me.MainTab_ReportTpg_ImageReportElementPropertyGrd.Location = New System.Drawing.Point(0, 0)
        Me.MainTab_ReportTpg_ImageReportElementPropertyGrd.Name = "MainTab_ReportTpg_ImageReportElementPropertyGrd"
        Me.MainTab_ReportTpg_ImageReportElementPropertyGrd.Size = New System.Drawing.Size(289, 70)
        Me.MainTab_ReportTpg_ImageReportElementPropertyGrd.TabIndex = 14
        '
        'MainTab_ReportTpg_TableReportElementPropertyGrd
        '
        Me.MainTab_ReportTpg_TableReportElementPropertyGrd.Dock = DockStyle.Fill
        Me.MainTab_ReportTpg_TableReportElementPropertyGrd.Location = New System.Drawing.Point(0, 0)
        Me.MainTab_ReportTpg_TableReportElementPropertyGrd.Name = "MainTab_ReportTpg_TableReportElementPropertyGrd"
        Me.MainTab_ReportTpg_TableReportElementPropertyGrd.Size = New System.Drawing.Size(289, 70)
        Me.MainTab_ReportTpg_TableReportElementPropertyGrd.TabIndex = 15
        '
        'MainTab_ReportTpg_ContentPnl
        '
        Me.MainTab_ReportTpg_ContentPnl.Controls.Add(Me.MainTab_ReportTpg_ContentPnl_FilterLbl)
        Me.MainTab_ReportTpg_ContentPnl.Controls.Add(Me.MainTab_ReportTpg_ContentPnl_FilterFld)
        Me.MainTab_ReportTpg_ContentPnl.Controls.Add(Me.MainTab_ReportTpg_ContentTvw)
        Me.MainTab_ReportTpg_ContentPnl.Dock = DockStyle.Top
        Me.MainTab_ReportTpg_ContentPnl.Location = New System.Drawing.Point(0, 0)
        Me.MainTab_ReportTpg_ContentPnl.Name = "MainTab_ReportTpg_ContentPnl"
        Me.MainTab_ReportTpg_ContentPnl.Size = New System.Drawing.Size(289, 319)
        Me.MainTab_ReportTpg_ContentPnl.TabIndex = 20
        '
        'MainTab_ReportTpg_ContentPnl_FilterLbl
        '
        Me.MainTab_ReportTpg_ContentPnl_FilterLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MainTab_ReportTpg_ContentPnl_FilterLbl.Location = New System.Drawing.Point(8, 12)
        Me.MainTab_ReportTpg_ContentPnl_FilterLbl.Name = "MainTab_ReportTpg_ContentPnl_FilterLbl"
        Me.MainTab_ReportTpg_ContentPnl_FilterLbl.Size = New System.Drawing.Size(63, 17)
        Me.MainTab_ReportTpg_ContentPnl_FilterLbl.TabIndex = 10014
        Me.MainTab_ReportTpg_ContentPnl_FilterLbl.Text = "Filter#"
        '
        'MainTab_ReportTpg_ContentPnl_FilterFld
        '
        Me.MainTab_ReportTpg_ContentPnl_FilterFld.BackColor = System.Drawing.Color.Gainsboro
        Me.MainTab_ReportTpg_ContentPnl_FilterFld.Location = New System.Drawing.Point(109, 12)
        Me.MainTab_ReportTpg_ContentPnl_FilterFld.Name = "MainTab_ReportTpg_ContentPnl_FilterFld"
        Me.MainTab_ReportTpg_ContentPnl_FilterFld.Size = New System.Drawing.Size(166, 29)
        Me.MainTab_ReportTpg_ContentPnl_FilterFld.TabIndex = 10013
        Me.MainTab_ReportTpg_ContentPnl_FilterFld.Value = ""
        '
        'MainTab_ReportTpg_ContentTvw
        '
        Me.MainTab_ReportTpg_ContentTvw.AutoScroll = True
        Me.MainTab_ReportTpg_ContentTvw.Dock = DockStyle.Bottom
        Me.MainTab_ReportTpg_ContentTvw.Location = New System.Drawing.Point(0, 44)
        Me.MainTab_ReportTpg_ContentTvw.Name = "MainTab_ReportTpg_ContentTvw"
        Me.MainTab_ReportTpg_ContentTvw.Size = New System.Drawing.Size(289, 275)
        Me.MainTab_ReportTpg_ContentTvw.TabIndex = 5
        '
        'MainTab_DatasourceBrowserTpg
        '
        Me.MainTab_DatasourceBrowserTpg.Controls.Add(Me.MainTab_DatasourceBrowserTpg_ContentTvw)
        Me.MainTab_DatasourceBrowserTpg.Controls.Add(Me.MainTab_DatasourceBrowserTpg_FilterLbl)
        Me.MainTab_DatasourceBrowserTpg.Controls.Add(Me.MainTab_DatasourceBrowserTpg_FilterFld)
        Me.MainTab_DatasourceBrowserTpg.ImageKey = "Image.Datasource.016"
        Me.MainTab_DatasourceBrowserTpg.Location = New System.Drawing.Point(4, 24)
        Me.MainTab_DatasourceBrowserTpg.Name = "MainTab_DatasourceBrowserTpg"
        Me.MainTab_DatasourceBrowserTpg.Padding = New Padding(3)
        Me.MainTab_DatasourceBrowserTpg.Size = New System.Drawing.Size(192, 72)
        Me.MainTab_DatasourceBrowserTpg.TabIndex = 1
        Me.MainTab_DatasourceBrowserTpg.Text = "Datasource Browser"
        Me.MainTab_DatasourceBrowserTpg.UseVisualStyleBackColor = True
        '
        'MainTab_DatasourceBrowserTpg_ContentTvw
        '
        Me.MainTab_DatasourceBrowserTpg_ContentTvw.AutoScroll = True
        Me.MainTab_DatasourceBrowserTpg_ContentTvw.Location = New System.Drawing.Point(6, 53)
        Me.MainTab_DatasourceBrowserTpg_ContentTvw.Name = "MainTab_DatasourceBrowserTpg_ContentTvw"
        Me.MainTab_DatasourceBrowserTpg_ContentTvw.Size = New System.Drawing.Size(277, 312)
        Me.MainTab_DatasourceBrowserTpg_ContentTvw.TabIndex = 10011
        '
        'MainTab_DatasourceBrowserTpg_FilterLbl
        '
        Me.MainTab_DatasourceBrowserTpg_FilterLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MainTab_DatasourceBrowserTpg_FilterLbl.Location = New System.Drawing.Point(16, 18)
        Me.MainTab_DatasourceBrowserTpg_FilterLbl.Name = "MainTab_DatasourceBrowserTpg_FilterLbl"
        Me.MainTab_DatasourceBrowserTpg_FilterLbl.Size = New System.Drawing.Size(63, 17)
        Me.MainTab_DatasourceBrowserTpg_FilterLbl.TabIndex = 10010
        Me.MainTab_DatasourceBrowserTpg_FilterLbl.Text = "Filter#"
        '
        'MainTab_DatasourceBrowserTpg_FilterFld
        '
        Me.MainTab_DatasourceBrowserTpg_FilterFld.BackColor = System.Drawing.Color.Gainsboro
        Me.MainTab_DatasourceBrowserTpg_FilterFld.Location = New System.Drawing.Point(117, 18)
        Me.MainTab_DatasourceBrowserTpg_FilterFld.Name = "MainTab_DatasourceBrowserTpg_FilterFld"
        Me.MainTab_DatasourceBrowserTpg_FilterFld.Size = New System.Drawing.Size(166, 29)
        Me.MainTab_DatasourceBrowserTpg_FilterFld.TabIndex = 0
        Me.MainTab_DatasourceBrowserTpg_FilterFld.Value = ""
        '
        'ImagesIlt
        '
        Me.ImagesIlt.ImageStream = CType(resources.GetObject("ImagesIlt.ImageStream"), ImageListStreamer)
        Me.ImagesIlt.TransparentColor = System.Drawing.Color.Transparent
        Me.ImagesIlt.Images.SetKeyName(0, "Image.Datasource.016")
        Me.ImagesIlt.Images.SetKeyName(1, "Image.Report.016")
        '
        'MainTab_ReportTpg_TemplatesCmn
        '
        Me.MainTab_ReportTpg_TemplatesCmn.Items.AddRange({Me.MainTab_ReportTpg_TemplatesCmn_NewTemplateItm, Me.MainTab_ReportTpg_TemplatesCmn_ImportTemplateItm})
        Me.MainTab_ReportTpg_TemplatesCmn.Name = "MainTab_ReportTpg_TemplatesCmn"
        Me.MainTab_ReportTpg_TemplatesCmn.Size = New System.Drawing.Size(169, 48)
        '
        'MainTab_ReportTpg_TemplatesCmn_NewTemplateItm
        '
        Me.MainTab_ReportTpg_TemplatesCmn_NewTemplateItm.Name = "MainTab_ReportTpg_TemplatesCmn_NewTemplateItm"
        Me.MainTab_ReportTpg_TemplatesCmn_NewTemplateItm.Size = New System.Drawing.Size(168, 22)
        Me.MainTab_ReportTpg_TemplatesCmn_NewTemplateItm.Text = "New Template"
        '
        'MainTab_ReportTpg_TemplatesCmn_ImportTemplateItm
        '
        Me.MainTab_ReportTpg_TemplatesCmn_ImportTemplateItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Import_016
        Me.MainTab_ReportTpg_TemplatesCmn_ImportTemplateItm.Name = "MainTab_ReportTpg_TemplatesCmn_ImportTemplateItm"
        Me.MainTab_ReportTpg_TemplatesCmn_ImportTemplateItm.Size = New System.Drawing.Size(168, 22)
        Me.MainTab_ReportTpg_TemplatesCmn_ImportTemplateItm.Text = "Import Template#"
        '
        'MainTab_ReportTpg_ParametersCmn
        '
        Me.MainTab_ReportTpg_ParametersCmn.Items.AddRange({Me.MainTab_ReportTpg_ParametersCmn_NewParameterItm})
        Me.MainTab_ReportTpg_ParametersCmn.Name = "MainTab_ReportTpg_TemplatesCmn"
        Me.MainTab_ReportTpg_ParametersCmn.Size = New System.Drawing.Size(156, 26)
        '
        'MainTab_ReportTpg_ParametersCmn_NewParameterItm
        '
        Me.MainTab_ReportTpg_ParametersCmn_NewParameterItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Parameter_016
        Me.MainTab_ReportTpg_ParametersCmn_NewParameterItm.Name = "MainTab_ReportTpg_ParametersCmn_NewParameterItm"
        Me.MainTab_ReportTpg_ParametersCmn_NewParameterItm.Size = New System.Drawing.Size(155, 22)
        Me.MainTab_ReportTpg_ParametersCmn_NewParameterItm.Text = "New Parameter"
        '
        'MainTab_ReportTpg_ElementsCmn
        '
        Me.MainTab_ReportTpg_ElementsCmn.Items.AddRange({Me.MainTab_ReportTpg_ElementsCmn_NewChartElementItm,
                                                            Me.MainTab_ReportTpg_ElementsCmn_NewTableElementItm,
                                                            Me.MainTab_ReportTpg_ElementsCmn_NewImageElementItm,
                                                            Me.MainTab_ReportTpg_ElementsCmn_NewExpressionElementItm,
                                                            Me.MainTab_ReportTpg_ElementsCmn_NewHyperlinkElementItm,
                                                            Me.MainTab_ReportTpg_ElementsCmn_NewConditionElementItm,
                                                            Me.MainTab_ReportTpg_ElementsCmn_NewRepeaterElementItm,
                                                            Me.MainTab_ReportTpg_ElementsCmn_Separator1Itm,
                                                            Me.MainTab_ReportTpg_ElementsCmn_NewElementGroupItm})
        Me.MainTab_ReportTpg_ElementsCmn.Name = "MainTab_ReportTpg_TemplatesCmn"
        Me.MainTab_ReportTpg_ElementsCmn.Size = New System.Drawing.Size(206, 186)
        '
        'MainTab_ReportTpg_ElementsCmn_NewChartElementItm
        '
        Me.MainTab_ReportTpg_ElementsCmn_NewChartElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Chart_016
        Me.MainTab_ReportTpg_ElementsCmn_NewChartElementItm.Name = "MainTab_ReportTpg_ElementsCmn_NewChartElementItm"
        Me.MainTab_ReportTpg_ElementsCmn_NewChartElementItm.Size = New System.Drawing.Size(205, 22)
        Me.MainTab_ReportTpg_ElementsCmn_NewChartElementItm.Text = "New Chart Element"
        '
        'MainTab_ReportTpg_ElementsCmn_NewTableElementItm
        '
        Me.MainTab_ReportTpg_ElementsCmn_NewTableElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Table_016
        Me.MainTab_ReportTpg_ElementsCmn_NewTableElementItm.Name = "MainTab_ReportTpg_ElementsCmn_NewTableElementItm"
        Me.MainTab_ReportTpg_ElementsCmn_NewTableElementItm.Size = New System.Drawing.Size(205, 22)
        Me.MainTab_ReportTpg_ElementsCmn_NewTableElementItm.Text = "New Table Element"
        '
        'MainTab_ReportTpg_ElementsCmn_NewImageElementItm
        '
        Me.MainTab_ReportTpg_ElementsCmn_NewImageElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Image_016
        Me.MainTab_ReportTpg_ElementsCmn_NewImageElementItm.Name = "MainTab_ReportTpg_ElementsCmn_NewImageElementItm"
        Me.MainTab_ReportTpg_ElementsCmn_NewImageElementItm.Size = New System.Drawing.Size(205, 22)
        Me.MainTab_ReportTpg_ElementsCmn_NewImageElementItm.Text = "New Image Element"
        '
        'MainTab_ReportTpg_ElementsCmn_NewExpressionElementItm
        '
        Me.MainTab_ReportTpg_ElementsCmn_NewExpressionElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Expression_016
        Me.MainTab_ReportTpg_ElementsCmn_NewExpressionElementItm.Name = "MainTab_ReportTpg_ElementsCmn_NewExpressionElementItm"
        Me.MainTab_ReportTpg_ElementsCmn_NewExpressionElementItm.Size = New System.Drawing.Size(205, 22)
        Me.MainTab_ReportTpg_ElementsCmn_NewExpressionElementItm.Text = "New Expression Element"
        '
        'MainTab_ReportTpg_ElementsCmn_NewHyperlinkElementItm
        '
        Me.MainTab_ReportTpg_ElementsCmn_NewHyperlinkElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Hyperlink_016
        Me.MainTab_ReportTpg_ElementsCmn_NewHyperlinkElementItm.Name = "MainTab_ReportTpg_ElementsCmn_NewHyperlinkElementItm"
        Me.MainTab_ReportTpg_ElementsCmn_NewHyperlinkElementItm.Size = New System.Drawing.Size(205, 22)
        Me.MainTab_ReportTpg_ElementsCmn_NewHyperlinkElementItm.Text = "New Hyperlink Element#"
        '
        'MainTab_ReportTpg_ElementsCmn_NewConditionElementItm
        '
        Me.MainTab_ReportTpg_ElementsCmn_NewConditionElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Condition_016
        Me.MainTab_ReportTpg_ElementsCmn_NewConditionElementItm.Name = "MainTab_ReportTpg_ElementsCmn_NewConditionElementItm"
        Me.MainTab_ReportTpg_ElementsCmn_NewConditionElementItm.Size = New System.Drawing.Size(205, 22)
        Me.MainTab_ReportTpg_ElementsCmn_NewConditionElementItm.Text = "New Condition Element"
        '
        'MainTab_ReportTpg_ElementsCmn_NewRepeaterElementItm
        '
        Me.MainTab_ReportTpg_ElementsCmn_NewRepeaterElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Repeater_016
        Me.MainTab_ReportTpg_ElementsCmn_NewRepeaterElementItm.Name = "MainTab_ReportTpg_ElementsCmn_NewRepeaterElementItm"
        Me.MainTab_ReportTpg_ElementsCmn_NewRepeaterElementItm.Size = New System.Drawing.Size(205, 22)
        Me.MainTab_ReportTpg_ElementsCmn_NewRepeaterElementItm.Text = "New Repeater Element"
        '
        'MainTab_ReportTpg_ElementsCmn_Separator1Itm
        '
        Me.MainTab_ReportTpg_ElementsCmn_Separator1Itm.Name = "MainTab_ReportTpg_ElementsCmn_Separator1Itm"
        Me.MainTab_ReportTpg_ElementsCmn_Separator1Itm.Size = New System.Drawing.Size(202, 6)
        '
        'MainTab_ReportTpg_ElementsCmn_NewElementGroupItm
        '
        Me.MainTab_ReportTpg_ElementsCmn_NewElementGroupItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElementGroup_016
        Me.MainTab_ReportTpg_ElementsCmn_NewElementGroupItm.Name = "MainTab_ReportTpg_ElementsCmn_NewElementGroupItm"
        Me.MainTab_ReportTpg_ElementsCmn_NewElementGroupItm.Size = New System.Drawing.Size(205, 22)
        Me.MainTab_ReportTpg_ElementsCmn_NewElementGroupItm.Text = "New Element Group"
        '
        'MainTab_ReportTpg_ReportElementGroupCmn
        '
        Me.MainTab_ReportTpg_ReportElementGroupCmn.Items.AddRange({Me.MainTab_ReportTpg_ReportElementGroupCmn_NewChartElementItm,
                                                                             Me.MainTab_ReportTpg_ReportElementGroupCmn_NewTableElementItm,
                                                                             Me.MainTab_ReportTpg_ReportElementGroupCmn_NewImageElementItm,
                                                                             Me.MainTab_ReportTpg_ReportElementGroupCmn_NewExpressionElementItm,
                                                                             Me.MainTab_ReportTpg_ReportElementGroupCmn_NewHyperlinkElementItm,
                                                                             Me.MainTab_ReportTpg_ReportElementGroupCmn_NewConditionElementItm,
                                                                             Me.MainTab_ReportTpg_ReportElementGroupCmn_NewRepeaterElementItm,
                                                                             Me.MainTab_ReportTpg_ReportElementGroupCmn_Separator1Itm,
                                                                             Me.MainTab_ReportTpg_ReportElementGroupCmn_DeleteElementGroupItm})
        Me.MainTab_ReportTpg_ReportElementGroupCmn.Name = "MainTab_ReportTpg_TemplatesCmn"
        Me.MainTab_ReportTpg_ReportElementGroupCmn.Size = New System.Drawing.Size(206, 186)
        '
        'MainTab_ReportTpg_ReportElementGroupCmn_NewChartElementItm
        '
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewChartElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Chart_016
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewChartElementItm.Name = "MainTab_ReportTpg_ReportElementGroupCmn_NewChartElementItm"
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewChartElementItm.Size = New System.Drawing.Size(205, 22)
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewChartElementItm.Text = "New Chart Element"
        '
        'MainTab_ReportTpg_ReportElementGroupCmn_NewTableElementItm
        '
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewTableElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Table_016
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewTableElementItm.Name = "MainTab_ReportTpg_ReportElementGroupCmn_NewTableElementItm"
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewTableElementItm.Size = New System.Drawing.Size(205, 22)
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewTableElementItm.Text = "New Table Element"
        '
        'MainTab_ReportTpg_ReportElementGroupCmn_NewImageElementItm
        '
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewImageElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Image_016
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewImageElementItm.Name = "MainTab_ReportTpg_ReportElementGroupCmn_NewImageElementItm"
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewImageElementItm.Size = New System.Drawing.Size(205, 22)
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewImageElementItm.Text = "New Image Element"
        '
        'MainTab_ReportTpg_ReportElementGroupCmn_NewExpressionElementItm
        '
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewExpressionElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Expression_016
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewExpressionElementItm.Name = "MainTab_ReportTpg_ReportElementGroupCmn_NewExpressionElementItm"
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewExpressionElementItm.Size = New System.Drawing.Size(205, 22)
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewExpressionElementItm.Text = "New Expression Element"
        '
        'MainTab_ReportTpg_ReportElementGroupCmn_NewHyperlinkElementItm
        '
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewHyperlinkElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Hyperlink_016
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewHyperlinkElementItm.Name = "MainTab_ReportTpg_ReportElementGroupCmn_NewHyperlinkElementItm"
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewHyperlinkElementItm.Size = New System.Drawing.Size(205, 22)
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewHyperlinkElementItm.Text = "New Hyperlink Element#"
        '
        'MainTab_ReportTpg_ReportElementGroupCmn_NewConditionElementItm
        '
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewConditionElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Condition_016
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewConditionElementItm.Name = "MainTab_ReportTpg_ReportElementGroupCmn_NewConditionElementItm"
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewConditionElementItm.Size = New System.Drawing.Size(205, 22)
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewConditionElementItm.Text = "New Condition Element"
        '
        'MainTab_ReportTpg_ReportElementGroupCmn_NewRepeaterElementItm
        '
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewRepeaterElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Repeater_016
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewRepeaterElementItm.Name = "MainTab_ReportTpg_ReportElementGroupCmn_NewRepeaterElementItm"
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewRepeaterElementItm.Size = New System.Drawing.Size(205, 22)
        Me.MainTab_ReportTpg_ReportElementGroupCmn_NewRepeaterElementItm.Text = "New Repeater Element"
        '
        'MainTab_ReportTpg_ReportElementGroupCmn_Separator1Itm
        '
        Me.MainTab_ReportTpg_ReportElementGroupCmn_Separator1Itm.Name = "MainTab_ReportTpg_ReportElementGroupCmn_Separator1Itm"
        Me.MainTab_ReportTpg_ReportElementGroupCmn_Separator1Itm.Size = New System.Drawing.Size(202, 6)
        '
        'MainTab_ReportTpg_ReportElementGroupCmn_DeleteElementGroupItm
        '
        Me.MainTab_ReportTpg_ReportElementGroupCmn_DeleteElementGroupItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Delete_016
        Me.MainTab_ReportTpg_ReportElementGroupCmn_DeleteElementGroupItm.Name = "MainTab_ReportTpg_ReportElementGroupCmn_DeleteElementGroupItm"
        Me.MainTab_ReportTpg_ReportElementGroupCmn_DeleteElementGroupItm.Size = New System.Drawing.Size(205, 22)
        Me.MainTab_ReportTpg_ReportElementGroupCmn_DeleteElementGroupItm.Text = "Delete Element Group#"
        '
        'MainTab_ReportTpg_ElementCmn
        '
        Me.MainTab_ReportTpg_ElementCmn.Items.AddRange({Me.MainTab_ReportTpg_ElementCmn_CreateCopyItm, Me.MainTab_ReportTpg_ElementCmn_DeleteElementItm})
        Me.MainTab_ReportTpg_ElementCmn.Name = "MainTab_ReportTpg_TemplatesCmn"
        Me.MainTab_ReportTpg_ElementCmn.Size = New System.Drawing.Size(161, 48)
        '
        'MainTab_ReportTpg_ElementCmn_CreateCopyItm
        '
        Me.MainTab_ReportTpg_ElementCmn_CreateCopyItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Copy_016
        Me.MainTab_ReportTpg_ElementCmn_CreateCopyItm.Name = "MainTab_ReportTpg_ElementCmn_CreateCopyItm"
        Me.MainTab_ReportTpg_ElementCmn_CreateCopyItm.Size = New System.Drawing.Size(160, 22)
        Me.MainTab_ReportTpg_ElementCmn_CreateCopyItm.Text = "Create Copy#"
        '
        'MainTab_ReportTpg_ElementCmn_DeleteElementItm
        '
        Me.MainTab_ReportTpg_ElementCmn_DeleteElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Delete_016
        Me.MainTab_ReportTpg_ElementCmn_DeleteElementItm.Name = "MainTab_ReportTpg_ElementCmn_DeleteElementItm"
        Me.MainTab_ReportTpg_ElementCmn_DeleteElementItm.Size = New System.Drawing.Size(160, 22)
        Me.MainTab_ReportTpg_ElementCmn_DeleteElementItm.Text = "Delete Element#"
        '
        'MainTab_DatasourceBrowserTpg_FieldCmn
        '
        Me.MainTab_DatasourceBrowserTpg_FieldCmn.Items.AddRange({Me.MainTab_DatasourceBrowserTpg_FieldCmn_NewExpressionElementItm, Me.MainTab_DatasourceBrowserTpg_FieldCmn_NewRepeaterElementItm})
        Me.MainTab_DatasourceBrowserTpg_FieldCmn.Name = "MainTab_ReportTpg_TemplatesCmn"
        Me.MainTab_DatasourceBrowserTpg_FieldCmn.Size = New System.Drawing.Size(204, 48)
        '
        'MainTab_DatasourceBrowserTpg_FieldCmn_NewExpressionElementItm
        '
        Me.MainTab_DatasourceBrowserTpg_FieldCmn_NewExpressionElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Expression_016
        Me.MainTab_DatasourceBrowserTpg_FieldCmn_NewExpressionElementItm.Name = "MainTab_DatasourceBrowserTpg_FieldCmn_NewExpressionElementItm"
        Me.MainTab_DatasourceBrowserTpg_FieldCmn_NewExpressionElementItm.Size = New System.Drawing.Size(203, 22)
        Me.MainTab_DatasourceBrowserTpg_FieldCmn_NewExpressionElementItm.Text = "New Expression Element"
        '
        'MainTab_DatasourceBrowserTpg_FieldCmn_NewRepeaterElementItm
        '
        Me.MainTab_DatasourceBrowserTpg_FieldCmn_NewRepeaterElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Repeater_016
        Me.MainTab_DatasourceBrowserTpg_FieldCmn_NewRepeaterElementItm.Name = "MainTab_DatasourceBrowserTpg_FieldCmn_NewRepeaterElementItm"
        Me.MainTab_DatasourceBrowserTpg_FieldCmn_NewRepeaterElementItm.Size = New System.Drawing.Size(203, 22)
        Me.MainTab_DatasourceBrowserTpg_FieldCmn_NewRepeaterElementItm.Text = "New Repeater Element"
        '
        'MainTab_DatasourceBrowserTpg_VariableCmn
        '
        Me.MainTab_DatasourceBrowserTpg_VariableCmn.Items.AddRange({Me.MainTab_DatasourceBrowserTpg_VariableCmn_NewExpressionElementItm})
        Me.MainTab_DatasourceBrowserTpg_VariableCmn.Name = "MainTab_ReportTpg_TemplatesCmn"
        Me.MainTab_DatasourceBrowserTpg_VariableCmn.Size = New System.Drawing.Size(204, 26)
        '
        'MainTab_DatasourceBrowserTpg_VariableCmn_NewExpressionElementItm
        '
        Me.MainTab_DatasourceBrowserTpg_VariableCmn_NewExpressionElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Expression_016
        Me.MainTab_DatasourceBrowserTpg_VariableCmn_NewExpressionElementItm.Name = "MainTab_DatasourceBrowserTpg_VariableCmn_NewExpressionElementItm"
        Me.MainTab_DatasourceBrowserTpg_VariableCmn_NewExpressionElementItm.Size = New System.Drawing.Size(203, 22)
        Me.MainTab_DatasourceBrowserTpg_VariableCmn_NewExpressionElementItm.Text = "New Expression Element"
        '
        'MainTab_ReportTpg_TemplateCmn
        '
        Me.MainTab_ReportTpg_TemplateCmn.Items.AddRange({Me.MainTab_ReportTpg_TemplateCmn_CreateCopyItm,
                                                            Me.MainTab_ReportTpg_TemplateCmn_ExportTemplateItm,
                                                            Me.MainTab_ReportTpg_TemplateCmn_DeleteTemplateItm,
                                                            Me.MainTab_ReportTpg_TemplateCmn_Separator1Itm,
                                                            Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelPreviewItm,
                                                            Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelWithMacrosPreviewItm,
                                                            Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftPowerPointPreviewItm,
                                                            Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftWordPreviewItm,
                                                            Me.MainTab_ReportTpg_TemplateCmn_CreateHtmlPreviewItm,
                                                            Me.MainTab_ReportTpg_TemplateCmn_CreateAdobePdfPreviewItm,
                                                            Me.MainTab_ReportTpg_TemplateCmn_CreateCsvPreviewItm,
                                                            Me.MainTab_ReportTpg_TemplateCmn_CreateXmlPreviewItm})
        Me.MainTab_ReportTpg_TemplateCmn.Name = "MainTab_ReportTpg_TemplatesCmn"
        Me.MainTab_ReportTpg_TemplateCmn.Size = New System.Drawing.Size(314, 252)
        '
        'MainTab_ReportTpg_TemplateCmn_CreateCopyItm
        '
        Me.MainTab_ReportTpg_TemplateCmn_CreateCopyItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Copy_016
        Me.MainTab_ReportTpg_TemplateCmn_CreateCopyItm.Name = "MainTab_ReportTpg_TemplateCmn_CreateCopyItm"
        Me.MainTab_ReportTpg_TemplateCmn_CreateCopyItm.Size = New System.Drawing.Size(313, 22)
        Me.MainTab_ReportTpg_TemplateCmn_CreateCopyItm.Text = "Create Copy#"
        '
        'MainTab_ReportTpg_TemplateCmn_ExportTemplateItm
        '
        Me.MainTab_ReportTpg_TemplateCmn_ExportTemplateItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Export_016
        Me.MainTab_ReportTpg_TemplateCmn_ExportTemplateItm.Name = "MainTab_ReportTpg_TemplateCmn_ExportTemplateItm"
        Me.MainTab_ReportTpg_TemplateCmn_ExportTemplateItm.Size = New System.Drawing.Size(313, 22)
        Me.MainTab_ReportTpg_TemplateCmn_ExportTemplateItm.Text = "Export Template#"
        '
        'MainTab_ReportTpg_TemplateCmn_DeleteTemplateItm
        '
        Me.MainTab_ReportTpg_TemplateCmn_DeleteTemplateItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Delete_016
        Me.MainTab_ReportTpg_TemplateCmn_DeleteTemplateItm.Name = "MainTab_ReportTpg_TemplateCmn_DeleteTemplateItm"
        Me.MainTab_ReportTpg_TemplateCmn_DeleteTemplateItm.Size = New System.Drawing.Size(313, 22)
        Me.MainTab_ReportTpg_TemplateCmn_DeleteTemplateItm.Text = "Delete Template#"
        '
        'MainTab_ReportTpg_TemplateCmn_Separator1Itm
        '
        Me.MainTab_ReportTpg_TemplateCmn_Separator1Itm.Name = "MainTab_ReportTpg_TemplateCmn_Separator1Itm"
        Me.MainTab_ReportTpg_TemplateCmn_Separator1Itm.Size = New System.Drawing.Size(310, 6)
        '
        'MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelPreviewItm
        '
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_MicrosoftExcel_016
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelPreviewItm.Name = "MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelPreviewItm"
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelPreviewItm.Size = New System.Drawing.Size(313, 22)
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelPreviewItm.Text = "Create Microsoft Excel Preview#"
        '
        'MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelWithMacrosPreviewItm
        '
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelWithMacrosPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_MicrosoftExcelWithMacros_016
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelWithMacrosPreviewItm.Name = "MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelWithMacrosPreviewItm"
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelWithMacrosPreviewItm.Size = New System.Drawing.Size(313, 22)
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelWithMacrosPreviewItm.Text = "Create Microsoft Excel With Macros Preview#"
        '
        'MainTab_ReportTpg_TemplateCmn_CreateMicrosoftPowerPointPreviewItm
        '
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftPowerPointPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_MicrosoftPowerPoint_016
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftPowerPointPreviewItm.Name = "MainTab_ReportTpg_TemplateCmn_CreateMicrosoftPowerPointPreviewItm"
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftPowerPointPreviewItm.Size = New System.Drawing.Size(313, 22)
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftPowerPointPreviewItm.Text = "Create Microsoft PowerPoint Preview#"
        '
        'MainTab_ReportTpg_TemplateCmn_CreateMicrosoftWordPreviewItm
        '
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftWordPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_MicrosoftWord_016
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftWordPreviewItm.Name = "MainTab_ReportTpg_TemplateCmn_CreateMicrosoftWordPreviewItm"
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftWordPreviewItm.Size = New System.Drawing.Size(313, 22)
        Me.MainTab_ReportTpg_TemplateCmn_CreateMicrosoftWordPreviewItm.Text = "Create Microsoft Word Preview#"
        '
        'MainTab_ReportTpg_TemplateCmn_CreateHtmlPreviewItm
        '
        Me.MainTab_ReportTpg_TemplateCmn_CreateHtmlPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_HtmlPage_016
        Me.MainTab_ReportTpg_TemplateCmn_CreateHtmlPreviewItm.Name = "MainTab_ReportTpg_TemplateCmn_CreateHtmlPreviewItm"
        Me.MainTab_ReportTpg_TemplateCmn_CreateHtmlPreviewItm.Size = New System.Drawing.Size(313, 22)
        Me.MainTab_ReportTpg_TemplateCmn_CreateHtmlPreviewItm.Text = "Create HTML Preview#"
        '
        'MainTab_ReportTpg_TemplateCmn_CreateAdobePdfPreviewItm
        '
        Me.MainTab_ReportTpg_TemplateCmn_CreateAdobePdfPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Pdf_016
        Me.MainTab_ReportTpg_TemplateCmn_CreateAdobePdfPreviewItm.Name = "MainTab_ReportTpg_TemplateCmn_CreateAdobePdfPreviewItm"
        Me.MainTab_ReportTpg_TemplateCmn_CreateAdobePdfPreviewItm.Size = New System.Drawing.Size(313, 22)
        Me.MainTab_ReportTpg_TemplateCmn_CreateAdobePdfPreviewItm.Text = "Create Adobe PDF Preview#"
        '
        'MainTab_ReportTpg_TemplateCmn_CreateCsvPreviewItm
        '
        Me.MainTab_ReportTpg_TemplateCmn_CreateCsvPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Csv_016
        Me.MainTab_ReportTpg_TemplateCmn_CreateCsvPreviewItm.Name = "MainTab_ReportTpg_TemplateCmn_CreateCsvPreviewItm"
        Me.MainTab_ReportTpg_TemplateCmn_CreateCsvPreviewItm.Size = New System.Drawing.Size(313, 22)
        Me.MainTab_ReportTpg_TemplateCmn_CreateCsvPreviewItm.Text = "Create CSV Preview#"
        '
        'MainTab_ReportTpg_TemplateCmn_CreateXmlPreviewItm
        '
        Me.MainTab_ReportTpg_TemplateCmn_CreateXmlPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Xml_016
        Me.MainTab_ReportTpg_TemplateCmn_CreateXmlPreviewItm.Name = "MainTab_ReportTpg_TemplateCmn_CreateXmlPreviewItm"
        Me.MainTab_ReportTpg_TemplateCmn_CreateXmlPreviewItm.Size = New System.Drawing.Size(313, 22)
        Me.MainTab_ReportTpg_TemplateCmn_CreateXmlPreviewItm.Text = "Create XML Preview#"
        '
        'MainTab_ReportTpg_ModulesCmn
        '
        Me.MainTab_ReportTpg_ModulesCmn.Items.AddRange({Me.MainTab_ReportTpg_ModulesCmn_NewModuleItm})
        Me.MainTab_ReportTpg_ModulesCmn.Name = "MainTab_ReportTpg_TemplatesCmn"
        Me.MainTab_ReportTpg_ModulesCmn.Size = New System.Drawing.Size(150, 26)
        '
        'MainTab_ReportTpg_ModulesCmn_NewModuleItm
        '
        Me.MainTab_ReportTpg_ModulesCmn_NewModuleItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_VbNet_016
        Me.MainTab_ReportTpg_ModulesCmn_NewModuleItm.Name = "MainTab_ReportTpg_ModulesCmn_NewModuleItm"
        Me.MainTab_ReportTpg_ModulesCmn_NewModuleItm.Size = New System.Drawing.Size(149, 22)
        Me.MainTab_ReportTpg_ModulesCmn_NewModuleItm.Text = "New Module#"
        '
        'MainTab_ReportTpg_ModuleCmn
        '
        Me.MainTab_ReportTpg_ModuleCmn.Items.AddRange({Me.MainTab_ReportTpg_ModuleCmn_DeleteModuleItm})
        Me.MainTab_ReportTpg_ModuleCmn.Name = "MainTab_ReportTpg_TemplatesCmn"
        Me.MainTab_ReportTpg_ModuleCmn.Size = New System.Drawing.Size(159, 26)
        '
        'MainTab_ReportTpg_ModuleCmn_DeleteModuleItm
        '
        Me.MainTab_ReportTpg_ModuleCmn_DeleteModuleItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Delete_016
        Me.MainTab_ReportTpg_ModuleCmn_DeleteModuleItm.Name = "MainTab_ReportTpg_ModuleCmn_DeleteModuleItm"
        Me.MainTab_ReportTpg_ModuleCmn_DeleteModuleItm.Size = New System.Drawing.Size(158, 22)
        Me.MainTab_ReportTpg_ModuleCmn_DeleteModuleItm.Text = "Delete Module#"
        '
        'MainTab_DatasourceBrowserTpg_ObjectCmn
        '
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn.Items.AddRange({Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewChartElementItm, Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewTableElementItm, Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewExpressionElementWithObjectTitleItm})
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn.Name = "MainTab_ReportTpg_TemplatesCmn"
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn.Size = New System.Drawing.Size(313, 70)
        '
        'MainTab_DatasourceBrowserTpg_ObjectCmn_NewChartElementItm
        '
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewChartElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Chart_016
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewChartElementItm.Name = "MainTab_DatasourceBrowserTpg_ObjectCmn_NewChartElementItm"
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewChartElementItm.Size = New System.Drawing.Size(312, 22)
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewChartElementItm.Text = "New Chart Element#"
        '
        'MainTab_DatasourceBrowserTpg_ObjectCmn_NewTableElementItm
        '
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewTableElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Table_016
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewTableElementItm.Name = "MainTab_DatasourceBrowserTpg_ObjectCmn_NewTableElementItm"
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewTableElementItm.Size = New System.Drawing.Size(312, 22)
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewTableElementItm.Text = "New Table Element#"
        '
        'MainTab_DatasourceBrowserTpg_ObjectCmn_NewExpressionElementWithObjectTitleItm
        '
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewExpressionElementWithObjectTitleItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Expression_016
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewExpressionElementWithObjectTitleItm.Name = "MainTab_DatasourceBrowserTpg_ObjectCmn_NewExpressionElementWithObjectTitleItm"
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewExpressionElementWithObjectTitleItm.Size = New System.Drawing.Size(312, 22)
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn_NewExpressionElementWithObjectTitleItm.Text = "Create Expression Element from Object Title#"
        '
        'MainTab_DatasourceBrowserTpg_ContainerCmn
        '
        Me.MainTab_DatasourceBrowserTpg_ContainerCmn.Items.AddRange({Me.MainTab_DatasourceBrowserTpg_ContainerCmn_NewChartElementItm, Me.MainTab_DatasourceBrowserTpg_ContainerCmn_NewExpressionElementWithObjectTitleItm})
        Me.MainTab_DatasourceBrowserTpg_ContainerCmn.Name = "MainTab_ReportTpg_TemplatesCmn"
        Me.MainTab_DatasourceBrowserTpg_ContainerCmn.Size = New System.Drawing.Size(313, 48)
        '
        'MainTab_DatasourceBrowserTpg_ContainerCmn_NewChartElementItm
        '
        Me.MainTab_DatasourceBrowserTpg_ContainerCmn_NewChartElementItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Chart_016
        Me.MainTab_DatasourceBrowserTpg_ContainerCmn_NewChartElementItm.Name = "MainTab_DatasourceBrowserTpg_ContainerCmn_NewChartElementItm"
        Me.MainTab_DatasourceBrowserTpg_ContainerCmn_NewChartElementItm.Size = New System.Drawing.Size(312, 22)
        Me.MainTab_DatasourceBrowserTpg_ContainerCmn_NewChartElementItm.Text = "New Chart Element#"
        '
        'MainTab_DatasourceBrowserTpg_ContainerCmn_NewExpressionElementWithObjectTitleItm
        '
        Me.MainTab_DatasourceBrowserTpg_ContainerCmn_NewExpressionElementWithObjectTitleItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Expression_016
        Me.MainTab_DatasourceBrowserTpg_ContainerCmn_NewExpressionElementWithObjectTitleItm.Name = "MainTab_DatasourceBrowserTpg_ContainerCmn_NewExpressionElementWithObjectTitleItm"
        Me.MainTab_DatasourceBrowserTpg_ContainerCmn_NewExpressionElementWithObjectTitleItm.Size = New System.Drawing.Size(312, 22)
        Me.MainTab_DatasourceBrowserTpg_ContainerCmn_NewExpressionElementWithObjectTitleItm.Text = "Create Expression Element from Object Title#"
        '
        'MainTab_ReportTpg_ParameterCmn
        '
        Me.MainTab_ReportTpg_ParameterCmn.Items.AddRange({Me.MainTab_ReportTpg_ParameterCmn_DeleteParameterItm})
        Me.MainTab_ReportTpg_ParameterCmn.Name = "MainTab_ReportTpg_TemplatesCmn"
        Me.MainTab_ReportTpg_ParameterCmn.Size = New System.Drawing.Size(172, 26)
        '
        'MainTab_ReportTpg_ParameterCmn_DeleteParameterItm
        '
        Me.MainTab_ReportTpg_ParameterCmn_DeleteParameterItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Delete_016
        Me.MainTab_ReportTpg_ParameterCmn_DeleteParameterItm.Name = "MainTab_ReportTpg_ParameterCmn_DeleteParameterItm"
        Me.MainTab_ReportTpg_ParameterCmn_DeleteParameterItm.Size = New System.Drawing.Size(171, 22)
        Me.MainTab_ReportTpg_ParameterCmn_DeleteParameterItm.Text = "Delete Parameter#"
        '
        'ContentExplorer
        '
        Me.AutoScaleMode = AutoScaleMode.None
        Me.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Controls.Add(Me.ContainerPnl)
        Me.Name = "ContentExplorer"
        Me.Size = New System.Drawing.Size(992, 524)
        Me.ContainerPnl.ResumeLayout(False)
        Me.MainTab.ResumeLayout(False)
        Me.MainTab_ReportTpg.ResumeLayout(False)
        Me.MainTab_ReportTpg_PropertyGridPnl.ResumeLayout(False)
        Me.MainTab_ReportTpg_ContentPnl.ResumeLayout(False)
        Me.MainTab_DatasourceBrowserTpg.ResumeLayout(False)
        Me.MainTab_ReportTpg_TemplatesCmn.ResumeLayout(False)
        Me.MainTab_ReportTpg_ParametersCmn.ResumeLayout(False)
        Me.MainTab_ReportTpg_ElementsCmn.ResumeLayout(False)
        Me.MainTab_ReportTpg_ReportElementGroupCmn.ResumeLayout(False)
        Me.MainTab_ReportTpg_ElementCmn.ResumeLayout(False)
        Me.MainTab_DatasourceBrowserTpg_FieldCmn.ResumeLayout(False)
        Me.MainTab_DatasourceBrowserTpg_VariableCmn.ResumeLayout(False)
        Me.MainTab_ReportTpg_TemplateCmn.ResumeLayout(False)
        Me.MainTab_ReportTpg_ModulesCmn.ResumeLayout(False)
        Me.MainTab_ReportTpg_ModuleCmn.ResumeLayout(False)
        Me.MainTab_DatasourceBrowserTpg_ObjectCmn.ResumeLayout(False)
        Me.MainTab_DatasourceBrowserTpg_ContainerCmn.ResumeLayout(False)
        Me.MainTab_ReportTpg_ParameterCmn.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
