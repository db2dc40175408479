Namespace Ui
Partial Class ContentExplorer
    Inherits BaseControl

    Friend WithEvents MainTab_ReportTpg_ReportElementGroupCmn_NewExpressionElementItm As ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ReportElementGroupCmn_NewConditionElementItm As ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ReportElementGroupCmn_NewRepeaterElementItm As ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ElementCmn As ContextMenuStrip
    Friend WithEvents MainTab_ReportTpg_ElementCmn_DeleteElementItm As ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ElementCmn_CreateCopyItm As ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_RepeaterReportElementPropertyGrd As RepeaterReportElementPropertyGrid
    Friend WithEvents MainTab_DatasourceBrowserTpg_FilterFld As TextField
    Friend WithEvents MainTab_DatasourceBrowserTpg_FilterLbl As Label
    Friend WithEvents MainTab_DatasourceBrowserTpg_ContentTvw As TreeView
    Friend WithEvents MainTab_DatasourceBrowserTpg_FieldCmn As ContextMenuStrip
    Friend WithEvents MainTab_DatasourceBrowserTpg_FieldCmn_NewExpressionElementItm As ToolStripMenuItem
    Friend WithEvents MainTab_DatasourceBrowserTpg_FieldCmn_NewRepeaterElementItm As ToolStripMenuItem
    Friend WithEvents MainTab_DatasourceBrowserTpg_VariableCmn As ContextMenuStrip
    Friend WithEvents MainTab_DatasourceBrowserTpg_VariableCmn_NewExpressionElementItm As ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_TemplateCmn As ContextMenuStrip
    Friend WithEvents MainTab_ReportTpg_TemplateCmn_DeleteTemplateItm As ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_TemplateCmn_Separator1Itm As ToolStripSeparator
    Friend WithEvents MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelPreviewItm As ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_TemplateCmn_CreateMicrosoftPowerPointPreviewItm As ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_TemplateCmn_CreateMicrosoftWordPreviewItm As ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_TemplateCmn_CreateHtmlPreviewItm As ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_TemplateCmn_CreateAdobePdfPreviewItm As ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_TemplateCmn_CreateCsvPreviewItm As ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ModulesCmn As ContextMenuStrip
    Friend WithEvents MainTab_ReportTpg_ModulesCmn_NewModuleItm As ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_LocalModulePropertyGrd As LocalModulePropertyGrid
    Friend WithEvents MainTab_ReportTpg_ModuleCmn As ContextMenuStrip
    Friend WithEvents MainTab_ReportTpg_ModuleCmn_DeleteModuleItm As ToolStripMenuItem
    Friend WithEvents MainTab_DatasourceBrowserTpg_ObjectCmn As Windows.Forms.ContextMenuStrip
    Friend WithEvents MainTab_DatasourceBrowserTpg_ObjectCmn_NewChartElementItm As Windows.Forms.ToolStripMenuItem
End Class
End Namespace
