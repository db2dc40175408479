Namespace Ui
Partial Class ContentExplorer
    Inherits BaseControl

    Friend WithEvents TitleLbl As System.Windows.Forms.Label
    Friend WithEvents ContainerPnl As System.Windows.Forms.Panel
    Friend WithEvents MainTab As System.Windows.Forms.TabControl
    Friend WithEvents MainTab_ReportTpg As System.Windows.Forms.TabPage
    Friend WithEvents MainTab_DatasourceBrowserTpg As System.Windows.Forms.TabPage
    Friend WithEvents ImagesIlt As System.Windows.Forms.ImageList
    Friend WithEvents MainTab_ReportTpg_ContentTvw As TreeView
    Friend WithEvents MainTab_ReportTpg_PropertyGridPlaceholderLbl As System.Windows.Forms.Label
    Friend WithEvents MainTab_ReportTpg_ReportPropertyGrd As ReportPropertyGrid
    Friend WithEvents MainTab_ReportTpg_TemplatesCmn As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents MainTab_ReportTpg_TemplatesCmn_NewTemplateItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ReportTemplatePropertyGrd As ReportTemplatePropertyGrid
    Friend WithEvents MainTab_ReportTpg_ParametersCmn As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents MainTab_ReportTpg_ParametersCmn_NewParameterItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ParameterPropertyGrd As ParameterPropertyGrid
    Friend WithEvents MainTab_ReportTpg_ElementsCmn As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents MainTab_ReportTpg_ElementsCmn_NewChartElementItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ElementsCmn_NewTableElementItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ElementsCmn_NewImageElementItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ElementsCmn_NewExpressionElementItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ChartReportElementPropertyGrd As ChartReportElementPropertyGrid
    Friend WithEvents MainTab_ReportTpg_ExpressionReportElementPropertyGrd As ExpressionReportElementPropertyGrid
    Friend WithEvents MainTab_ReportTpg_ImageReportElementPropertyGrd As ImageReportElementPropertyGrid
    Friend WithEvents MainTab_ReportTpg_TableReportElementPropertyGrd As TableReportElementPropertyGrid
    Friend WithEvents MainTab_ReportTpg_ElementsCmn_NewRepeaterElementItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ElementsCmn_NewConditionElementItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ElementsCmn_Separator1Itm As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MainTab_ReportTpg_ElementsCmn_NewElementGroupItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ReportElementGroupPropertyGrd As ReportElementGroupPropertyGrid
    Friend WithEvents MainTab_ReportTpg_ReportElementGroupCmn As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents MainTab_ReportTpg_ReportElementGroupCmn_NewChartElementItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ReportElementGroupCmn_NewTableElementItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ReportElementGroupCmn_NewImageElementItm As System.Windows.Forms.ToolStripMenuItem
End Class
End Namespace
