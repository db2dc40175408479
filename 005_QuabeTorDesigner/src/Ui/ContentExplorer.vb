' Declares the controls and cleanup of a user control derived from BaseControl that holds report
' and data source menus, property grids, file dialogs, panels and a filter field. The constructor
' builds the controls through InitializeComponent, and Dispose releases the component container
' before handing off to the base class. A private group of TreeNode fields holds the report,
' parameters, modules, templates and elements nodes of a report tree, and all of them start as
' Nothing.
Imports QuabeTor.Library.TypeConversion
Imports Alsing.Windows.Forms.SyntaxBox
Imports QuabeTor.Designer.UI
Imports HtmlAgilityPack
Imports QuabeTor.Library.FileSystem
Imports System.IO.Compression
Imports QuabeTor.Library.Data

Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class ContentExplorer
    Inherits BaseControl

    ''' <summary>
    ''' InitializeComponent must run before any other member touches a control field, because until
    ''' then every WithEvents field is Nothing and no Handles-clause handler is attached.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Dispose run even if disposing the component container
        ' throws.
        Try
            ' Managed components are released only when disposing is True, so a finalizer-driven
            ' call with False leaves them alone, and a Nothing container is skipped.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Assigning a control to a WithEvents field hooks up every method that names it in a Handles
    ''' clause, and reassigning the field unhooks the previous instance.
    ''' </summary>
    Friend WithEvents MainTab_DatasourceBrowserTpg_ObjectCmn_NewTableElementItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ConditionReportElementPropertyGrd As ConditionReportElementPropertyGrid
    Friend WithEvents MainTab_DatasourceBrowserTpg_ContainerCmn As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents MainTab_DatasourceBrowserTpg_ContainerCmn_NewChartElementItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ParameterCmn As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents MainTab_ReportTpg_ParameterCmn_DeleteParameterItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_TemplatesCmn_ImportTemplateItm As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The open and save dialogs are single shared instances, so settings left on one by an earlier
    ''' use remain for the next use unless reset.
    ''' </summary>
    Friend WithEvents OpenFileDlg As System.Windows.Forms.OpenFileDialog
    Friend WithEvents MainTab_DatasourceBrowserTpg_ObjectCmn_NewExpressionElementWithObjectTitleItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_TemplateCmn_CreateCopyItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_TemplateCmn_ExportTemplateItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveFileDlg As System.Windows.Forms.SaveFileDialog
    Friend WithEvents MainTab_ReportTpg_VerticalSpt As System.Windows.Forms.Splitter
    Friend WithEvents MainTab_ReportTpg_PropertyGridPnl As System.Windows.Forms.Panel
    Friend WithEvents MainTab_ReportTpg_ContentPnl As System.Windows.Forms.Panel
    Friend WithEvents MainTab_DatasourceBrowserTpg_ContainerCmn_NewExpressionElementWithObjectTitleItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ElementsCmn_NewHyperlinkElementItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ReportElementGroupCmn_NewHyperlinkElementItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_HyperlinkReportElementPropertyGrd As HyperlinkReportElementPropertyGrid
    Friend WithEvents MainTab_ReportTpg_ReportElementGroupCmn_Separator1Itm As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MainTab_ReportTpg_ReportElementGroupCmn_DeleteElementGroupItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_TemplateCmn_CreateXmlPreviewItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelWithMacrosPreviewItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTab_ReportTpg_ContentPnl_FilterLbl As System.Windows.Forms.Label
    Friend WithEvents MainTab_ReportTpg_ContentPnl_FilterFld As TextField

#Region "'Old' declarations--------------------------------------------------------------------------------------------------------------------------------------------------------------------"
#Region "Fields------------------------------------------------------------------------------------------------------------------------------------------------------------------------------"
    ''' <summary>
    ''' These node fields begin as Nothing, so any code reading them must allow for Nothing until
    ''' the tree has been filled.
    ''' </summary>
    Private m_ReportTreeViewReportNode As TreeNode = Nothing
    Private m_ReportTreeViewParametersFolderNode As TreeNode = Nothing
    Private m_ReportTreeViewModulesFolderNode As TreeNode = Nothing
    Private m_ReportTreeViewTemplatesFolderNode As TreeNode = Nothing
    Private m_ReportTreeViewElementsFolderNode As TreeNode = Nothing
#End Region
#End Region
End Class
End Namespace
