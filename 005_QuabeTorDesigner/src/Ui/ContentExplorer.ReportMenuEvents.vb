' Handles the report tab's context-menu commands and the name-commit events of its property grids.
' Each command changes the report model inside a DataContext.CreateLock() scope. It then rebuilds
' the affected branch of MainTab_ReportTpg_ContentTvw and selects the new node with GetNodeByTag,
' because a rebuild replaces the old TreeNode objects. The template menu's Tag holds the
' ReportTemplateStructure itself, while the element and element-group menus hold the TreeNode.
' Choices that depend on the report kind, such as file filters, starter content and how an import
' is read, switch on the runtime type of DataContext.TemplateBasedReport. The name-commit handlers
' only copy the committed name into the selected tree node and into any dependent title.
Imports System.IO
Imports System.Text
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Io
Imports QuabeTor.Designer.Ui
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Partial Friend Class ContentExplorer
    Inherits BaseControl

#Region "Modules"

#Region "Commands"

#Region "ContextMenus"

#Region "Module"

#Region "New Module"

    ''' <summary>
    ''' Adds an empty module named with the localized "new module" phrase, then shows and selects
    ''' it. The reference is kept in LocalModuleStructure so the node can be found by tag after the
    ''' lock is released and the Modules branch has been rebuilt.
    ''' </summary>
    Private Sub MainTab_ReportTpg_ModulesCmn_NewModuleItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ModulesCmn_NewModuleItm.Click
        Dim LocalModuleStructure As LocalModuleStructure = Nothing
        Using DataContext.CreateLock()
            With DataContext.Report
                ' Modules.Last is read right after Add, so this relies on Add putting the new
                ' module at the end of the collection.
                .Modules.Add(New LocalModuleStructure)
                .Modules.Last.Name = RuntimeContext.Localize("[@Designer.Phrase.General.NewModule@]")
                LocalModuleStructure = .Modules.Last
            End With
        End Using
        ' The rebuild and the selection happen after the Using block ends, so the lock is not held
        ' during tree work here. The template-copy handler, by contrast, does this work inside its
        ' lock.
        ReloadReportTreeViewModules()
        ReportTreeViewModulesFolderNode.Expanded = True
        ' GetNodeByTag matches on the structure object, and the rebuild has just created a node
        ' for it.
        MainTab_ReportTpg_ContentTvw.SelectedNode = MainTab_ReportTpg_ContentTvw.GetNodeByTag(LocalModuleStructure)
    End Sub

#End Region

#End Region

#End Region

#End Region

#End Region

#Region "Templates"

#Region "ContextMenus"

#Region "Template"

#Region "Create Copy"

    ''' <summary>
    ''' Duplicates the template attached to the template context menu and appends the copy to the
    ''' report's templates. The copy's name gets a suffix: "Invoice" becomes "Invoice_" plus the
    ''' localized word for copy. The tree is then rebuilt and the copy's node is selected, all while
    ''' the lock is still held.
    ''' </summary>
    Private Sub MainTab_ReportTpg_TemplateCmn_CreateCopyItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_TemplateCmn_CreateCopyItm.Click
        Dim [Structure] As ReportTemplateStructure = Nothing
        Using DataContext.CreateLock()
            ' GetCopy returns a value that needs casting back to ReportTemplateStructure. The
            ' copy, not the original, is renamed and added, so the original keeps its name and
            ' content.
            [Structure] = CType(CType(MainTab_ReportTpg_TemplateCmn.Tag, ReportTemplateStructure).GetCopy, ReportTemplateStructure)
            With [Structure]
                .Name = .Name & "_" & RuntimeContext.Localize("[@Designer.Phrase.General.Copy@]")
            End With
            DataContext.TemplateBasedReport.Templates.Add([Structure])
            ReloadReportTreeViewTemplates()
            ' The result of GetNodeByTag is used without a check, which relies on the rebuild
            ' having produced a node for the new copy.
            MainTab_ReportTpg_ContentTvw.GetNodeByTag([Structure]).Selected = True
        End Using
    End Sub

#End Region

#Region "Export Template"

    ''' <summary>
    ''' Writes the raw Content bytes of the template in the menu's Tag to a file the user picks. The
    ''' suggested file name is the template name with characters invalid in file names replaced by
    ''' "_", followed by the extension that IoSupporter.GetTemplateExtension returns for that
    ''' template.
    ''' </summary>
    Private Sub MainTab_ReportTpg_TemplateCmn_ExportTemplateItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_TemplateCmn_ExportTemplateItm.Click
        Dim Template As ReportTemplateStructure = Nothing
        ' The template is read from the menu Tag before any lock is taken. Later its Name is read
        ' under a lock, and its Content is read outside one.
        Template = CType(MainTab_ReportTpg_TemplateCmn.Tag, ReportTemplateStructure)
        SaveFileDlg.Title = RuntimeContext.Localize("[@Designer.Phrase.General.ExportTemplate@]")
        Using DataContext.CreateLock()
            SaveFileDlg.FileName = IoSupporter.GetValidFileName(Template.Name, "_") & IoSupporter.GetTemplateExtension(Template)
        End Using
        ' The filter follows the exact runtime type of the report. If the type matches none of
        ' these branches, Filter keeps whatever value the dialog had from an earlier use.
        Using DataContext.CreateLock()
            Dim x = DataContext.TemplateBasedReport.GetType
            If x Is GetType(CsvReportStructure) Then
                SaveFileDlg.Filter = RuntimeContext.Localize("[@Designer.Phrase.FileSystem.CsvFileFilter@]")
            ElseIf x Is GetType(HtmlReportStructure) Then
                SaveFileDlg.Filter = RuntimeContext.Localize("[@Designer.Phrase.FileSystem.HtmlDocumentFilter@]")
            ElseIf x Is GetType(MicrosoftExcelReportStructure) Then
                SaveFileDlg.Filter = RuntimeContext.Localize("[@Designer.Phrase.FileSystem.MicrosoftExcelWorkbookFilter@]")
            ElseIf x Is GetType(MicrosoftPowerPointReportStructure) Then
                SaveFileDlg.Filter = RuntimeContext.Localize("[@Designer.Phrase.FileSystem.MicrosoftPowerPointPresentationFilter@]")
            ElseIf x Is GetType(MicrosoftWordReportStructure) Then
                SaveFileDlg.Filter = RuntimeContext.Localize("[@Designer.Phrase.FileSystem.MicrosoftWordDocumentFilter@]")
            ElseIf x Is GetType(XmlReportStructure) Then
                SaveFileDlg.Filter = RuntimeContext.Localize("[@Designer.Phrase.FileSystem.XmlFileFilter@]")
            End If
        End Using
        ' Any result other than OK leaves everything unchanged. On OK, File.WriteAllBytes creates
        ' the chosen file or overwrites an existing one with the template bytes.
        If SaveFileDlg.ShowDialog = DialogResult.OK Then
            Using New UiProcessingStatusContext
                File.WriteAllBytes(SaveFileDlg.FileName, Template.Content)
            End Using
        End If
    End Sub

#End Region

#Region "Delete Template"

    ''' <summary>
    ''' Removes the template in the menu's Tag from the report and closes the content editor opened
    ''' for that same object. It then rebuilds the Templates branch and selects the Templates
    ''' folder, since the deleted node no longer exists.
    ''' </summary>
    Private Sub MainTab_ReportTpg_TemplateCmn_DeleteTemplateItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_TemplateCmn_DeleteTemplateItm.Click
        Using DataContext.CreateLock()
            DataContext.TemplateBasedReport.Templates.Remove(CType(MainTab_ReportTpg_TemplateCmn.Tag, ReportTemplateStructure))
            ' Closes the editor by the same Tag object that was just removed from the model, so an
            ' editor left open cannot keep working on a template the report no longer contains.
            ContentEditorHost.CloseContentEditor(MainTab_ReportTpg_TemplateCmn.Tag)
            ReloadReportTreeViewTemplates()
            ReportTreeViewTemplatesFolderNode.Selected = True
        End Using
    End Sub

#End Region

#Region "Create Preview"

#Region "Adobe PDF"

    ''' <summary>
    ''' Each preview handler calls MainForm.CreatePreview with its own FileType, True and the
    ''' template's Name. The handlers differ only in the FileType they pass, and the template is
    ''' passed by name rather than as an object.
    ''' </summary>
    Private Sub MainTab_ReportTpg_TemplateCmn_CreateAdobePdfPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_TemplateCmn_CreateAdobePdfPreviewItm.Click
        RuntimeContext.MainForm.CreatePreview(FileType.AdobePdfDocument, True, CType(MainTab_ReportTpg_TemplateCmn.Tag, ReportTemplateStructure).Name)
    End Sub

#End Region

#Region "Microsoft Excel"

    Private Sub MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelPreviewItm.Click
        RuntimeContext.MainForm.CreatePreview(FileType.MicrosoftExcelWorkbook, True, CType(MainTab_ReportTpg_TemplateCmn.Tag, ReportTemplateStructure).Name)
    End Sub

#Region "Microsoft Excel With Macros"

    ''' <summary>
    ''' Same as the Excel preview, but it requests the macro-enabled workbook file type.
    ''' </summary>
    Private Sub MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelWithMacrosPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_TemplateCmn_CreateMicrosoftExcelWithMacrosPreviewItm.Click
        RuntimeContext.MainForm.CreatePreview(FileType.MicrosoftExcelMacroEnabledWorkbook, True, CType(MainTab_ReportTpg_TemplateCmn.Tag, ReportTemplateStructure).Name)
    End Sub

#End Region

#End Region

#Region "Microsoft PowerPoint"

    Private Sub MainTab_ReportTpg_TemplateCmn_CreateMicrosoftPowerPointPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_TemplateCmn_CreateMicrosoftPowerPointPreviewItm.Click
        RuntimeContext.MainForm.CreatePreview(FileType.MicrosoftPowerPointPresentation, True, CType(MainTab_ReportTpg_TemplateCmn.Tag, ReportTemplateStructure).Name)
    End Sub

#End Region

#Region "Microsoft Word"

    Private Sub MainTab_ReportTpg_TemplateCmn_CreateMicrosoftWordPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_TemplateCmn_CreateMicrosoftWordPreviewItm.Click
        RuntimeContext.MainForm.CreatePreview(FileType.MicrosoftWordDocument, True, CType(MainTab_ReportTpg_TemplateCmn.Tag, ReportTemplateStructure).Name)
    End Sub

#End Region

#Region "HTML"

    Private Sub MainTab_ReportTpg_TemplateCmn_CreateHtmlPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_TemplateCmn_CreateHtmlPreviewItm.Click
        RuntimeContext.MainForm.CreatePreview(FileType.HtmlDocument, True, CType(MainTab_ReportTpg_TemplateCmn.Tag, ReportTemplateStructure).Name)
    End Sub

#End Region

#Region "CSV"

    Private Sub MainTab_ReportTpg_TemplateCmn_CreateCsvPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_TemplateCmn_CreateCsvPreviewItm.Click
        ' Previews the template as CSV, identifying it by Name.
        RuntimeContext.MainForm.CreatePreview(FileType.CsvFile, True, CType(MainTab_ReportTpg_TemplateCmn.Tag, ReportTemplateStructure).Name)
    End Sub

#End Region

#Region "XML"

    Private Sub MainTab_ReportTpg_TemplateCmn_CreateXmlPreviewItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_TemplateCmn_CreateXmlPreviewItm.Click
        ' Previews the template as XML, identifying it by Name.
        RuntimeContext.MainForm.CreatePreview(FileType.XmlFile, True, CType(MainTab_ReportTpg_TemplateCmn.Tag, ReportTemplateStructure).Name)
    End Sub

#End Region

#End Region

#End Region

#Region "Templates"

#Region "New Template"

    ''' <summary>
    ''' Creates a template whose starter content depends on the report kind, adds it to the report
    ''' under the lock, then rebuilds the tree, expands the Templates folder and selects the new
    ''' node. CSV and XML templates start empty. HTML starts from the embedded HTML resource encoded
    ''' as UTF-8. PowerPoint and Word start from their embedded binary resources. Excel first asks
    ''' the user whether to create a normal or a macro-enabled workbook.
    ''' </summary>
    Private Sub MainTab_ReportTpg_TemplatesCmn_NewTemplateItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_TemplatesCmn_NewTemplateItm.Click
        Dim ReportTemplateStructure As ReportTemplateStructure = Nothing
        Dim SelectMicrosoftExcelReportTemplateTypeForm As SelectMicrosoftExcelReportTemplateTypeForm = Nothing
        Using DataContext.CreateLock()
            With DataContext.TemplateBasedReport
                ReportTemplateStructure = New ReportTemplateStructure
                ' Select Case compares Type objects, so only the exact runtime type matches a
                ' Case. A derived report type matches none of them.
                Select Case DataContext.TemplateBasedReport.GetType
                    Case GetType(CsvReportStructure)
                        ReportTemplateStructure.Name = RuntimeContext.Localize("[@Designer.Phrase.General.NewTemplate@]")
                        ReportTemplateStructure.Content = Encoding.UTF8.GetBytes(String.Empty)
                    Case GetType(HtmlReportStructure)
                        ReportTemplateStructure.Name = RuntimeContext.Localize("[@Designer.Phrase.General.NewTemplate@]")
                        ReportTemplateStructure.Content = Encoding.UTF8.GetBytes(My.Resources.File_Template_Html_htm)
                    Case GetType(MicrosoftExcelReportStructure)
                        SelectMicrosoftExcelReportTemplateTypeForm = New SelectMicrosoftExcelReportTemplateTypeForm
                        Using SelectMicrosoftExcelReportTemplateTypeForm
                        ' Return leaves the whole Sub from inside both Using blocks. Both the
                        ' dialog form and the data lock are therefore disposed, and no template is
                        ' added when the user cancels.
                        If SelectMicrosoftExcelReportTemplateTypeForm.ShowDialog <> DialogResult.OK Then Return
                        ReportTemplateStructure.Name = RuntimeContext.Localize("[@Designer.Phrase.General.NewTemplate@]")
                        ' Only the two Excel file types assign Content. Any other SelectedFileType
                        ' leaves Content unset.
                        Select Case SelectMicrosoftExcelReportTemplateTypeForm.SelectedFileType
                            Case FileType.MicrosoftExcelWorkbook
                                ReportTemplateStructure.Content = My.Resources.File_Template_MicrosoftExcel_xlsx
                            Case FileType.MicrosoftExcelMacroEnabledWorkbook
                                ReportTemplateStructure.Content = My.Resources.File_Template_MicrosoftExcel_xlsm
                        End Select
                        End Using
                    Case GetType(MicrosoftPowerPointReportStructure)
                        ReportTemplateStructure.Name = RuntimeContext.Localize("[@Designer.Phrase.General.NewTemplate@]")
                        ReportTemplateStructure.Content = My.Resources.File_Template_MicrosoftPowerPoint_pptx
                    Case GetType(MicrosoftWordReportStructure)
                        ReportTemplateStructure.Name = RuntimeContext.Localize("[@Designer.Phrase.General.NewTemplate@]")
                        ReportTemplateStructure.Content = My.Resources.File_Template_MicrosoftWord_docx
                    Case GetType(XmlReportStructure)
                        ReportTemplateStructure.Name = RuntimeContext.Localize("[@Designer.Phrase.General.NewTemplate@]")
                        ReportTemplateStructure.Content = Encoding.UTF8.GetBytes(String.Empty)
                End Select
                ' The template is added while the lock is still held, so the model change is
                ' complete before the tree is rebuilt outside the lock.
                .Templates.Add(ReportTemplateStructure)
            End With
        End Using
        ReloadReportTreeViewTemplates()
        ReportTreeViewTemplatesFolderNode.Expanded = True
        MainTab_ReportTpg_ContentTvw.SelectedNode = MainTab_ReportTpg_ContentTvw.GetNodeByTag(ReportTemplateStructure)
    End Sub

#End Region

#Region "Import Template"

    ''' <summary>
    ''' Imports a file as a new template named with the localized "imported template" phrase. The
    ''' first lock only sets the open dialog's filter for the report kind. The Excel filter accepts
    ''' both normal and macro-enabled workbooks.
    ''' </summary>
    Private Sub MainTab_ReportTpg_TemplatesCmn_ImportTemplateItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_TemplatesCmn_ImportTemplateItm.Click
        Dim ReportTemplateStructure As ReportTemplateStructure = Nothing
        OpenFileDlg.Title = RuntimeContext.Localize("[@Designer.Phrase.General.ImportTemplate@]")
        Using DataContext.CreateLock()
            ReportTemplateStructure = New ReportTemplateStructure
            Select Case DataContext.TemplateBasedReport.GetType
                Case GetType(CsvReportStructure)
                    OpenFileDlg.Filter = RuntimeContext.Localize("[@Designer.Phrase.FileSystem.CsvFileFilter@]")
                Case GetType(HtmlReportStructure)
                    OpenFileDlg.Filter = RuntimeContext.Localize("[@Designer.Phrase.FileSystem.HtmlDocumentFilter@]")
                Case GetType(MicrosoftExcelReportStructure)
                    OpenFileDlg.Filter = RuntimeContext.Localize("[@Designer.Phrase.FileSystem.MicrosoftExcelWorkbookOrMicrosoftExcelMacroEnabledWorkbookFilter@]")
                Case GetType(MicrosoftPowerPointReportStructure)
                    OpenFileDlg.Filter = RuntimeContext.Localize("[@Designer.Phrase.FileSystem.MicrosoftPowerPointPresentationFilter@]")
                Case GetType(MicrosoftWordReportStructure)
                    OpenFileDlg.Filter = RuntimeContext.Localize("[@Designer.Phrase.FileSystem.MicrosoftWordDocumentFilter@]")
                Case GetType(XmlReportStructure)
                    OpenFileDlg.Filter = RuntimeContext.Localize("[@Designer.Phrase.FileSystem.XmlFileFilter@]")
            End Select
        End Using
        ' When the dialog is cancelled, nothing is read or added and the tree stays as it was.
        If OpenFileDlg.ShowDialog = DialogResult.OK Then
            Using DataContext.CreateLock()
                With DataContext.TemplateBasedReport
                    ReportTemplateStructure = New ReportTemplateStructure
                    Select Case DataContext.TemplateBasedReport.GetType
                        ' Text formats are decoded by File.ReadAllText, which detects a byte-order
                        ' mark, and are stored again as UTF-8 without a preamble. For example, a
                        ' UTF-16 HTML file with a BOM ends up as UTF-8 bytes.
                        Case GetType(CsvReportStructure), GetType(HtmlReportStructure), GetType(XmlReportStructure)
                            ReportTemplateStructure.Name = RuntimeContext.Localize("[@Designer.Phrase.General.ImportedTemplate@]")
                            ReportTemplateStructure.Content = Encoding.UTF8.GetBytes(File.ReadAllText(OpenFileDlg.FileName))
                        ' Office formats are stored byte for byte, because re-encoding them as
                        ' text would corrupt the package.
                        Case GetType(MicrosoftExcelReportStructure), GetType(MicrosoftPowerPointReportStructure), GetType(MicrosoftWordReportStructure)
                            ReportTemplateStructure.Name = RuntimeContext.Localize("[@Designer.Phrase.General.ImportedTemplate@]")
                            ReportTemplateStructure.Content = File.ReadAllBytes(OpenFileDlg.FileName)
                    End Select
                    .Templates.Add(ReportTemplateStructure)
                End With
            End Using
            ' As with a new template, the tree is rebuilt and the node selected by tag after the
            ' lock is released.
            ReloadReportTreeViewTemplates()
            ReportTreeViewTemplatesFolderNode.Expanded = True
            MainTab_ReportTpg_ContentTvw.SelectedNode = MainTab_ReportTpg_ContentTvw.GetNodeByTag(ReportTemplateStructure)
        End If
    End Sub

#End Region

#End Region

#End Region

#End Region

#Region "Elements"

#Region "ContextMenus"

#Region "Element"

#Region "Create Copy"

    ''' <summary>
    ''' Copies the element whose TreeNode is in the element menu's Tag. The copy gets the same "_"
    ''' plus localized "copy" suffix as a template copy, and it lands in the same collection as the
    ''' original. Afterwards the Elements branch is rebuilt and the copy's node is selected, all
    ''' inside the lock.
    ''' </summary>
    Private Sub MainTab_ReportTpg_ElementCmn_CreateCopyItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ElementCmn_CreateCopyItm.Click
        Dim ReportElementTreeNode As TreeNode = Nothing
        Dim ReportElementGroupTreeNode As TreeNode = Nothing
        Dim [Structure] As ReportElementStructure = Nothing
        Dim Parent As ReportElementGroupStructure = Nothing
        Using DataContext.CreateLock()
            ReportElementTreeNode = CType(MainTab_ReportTpg_ElementCmn.Tag, TreeNode)
            ReportElementGroupTreeNode = MainTab_ReportTpg_ContentTvw.GetParentNode(ReportElementTreeNode)
            With CType(ReportElementTreeNode.Tag, ReportElementStructure)
                ' When GetParentNode returns a node, that node's Tag is taken as the owning
                ' ReportElementGroupStructure. With no parent node, Parent stays Nothing and the
                ' copy goes to the report's top-level Elements.
                If ReportElementGroupTreeNode IsNot Nothing Then Parent = CType(ReportElementGroupTreeNode.Tag, ReportElementGroupStructure)
                [Structure] = CType(.GetCopy, ReportElementStructure)
                With [Structure]
                    .Name = .Name & "_" & RuntimeContext.Localize("[@Designer.Phrase.General.Copy@]")
                End With
                If Parent Is Nothing Then
                    DataContext.TemplateBasedReport.Elements.Add([Structure])
                Else
                    Parent.Elements.Add([Structure])
                End If
                ReloadReportTreeViewElements()
                ' The TreeNode references read above belong to the old tree, so the selection uses
                ' GetNodeByTag on the new copy after the rebuild.
                MainTab_ReportTpg_ContentTvw.GetNodeByTag([Structure]).Selected = True
            End With
        End Using
    End Sub

#End Region

#Region "Delete Element"

    ''' <summary>
    ''' Removes the element whose TreeNode is in the menu's Tag. The owning collection is found from
    ''' the parent node. If the parent is the Elements folder node, the element is removed from the
    ''' report's top-level list. Otherwise the parent's Tag is the group the element is removed
    ''' from.
    ''' </summary>
    Private Sub MainTab_ReportTpg_ElementCmn_DeleteElementItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ElementCmn_DeleteElementItm.Click
        Dim ReportElementTreeNode As TreeNode = Nothing
        Dim ReportElementGroupTreeNode As TreeNode = Nothing
        Dim Parent As ReportElementGroupStructure = Nothing
        Using DataContext.CreateLock()
            ReportElementTreeNode = CType(MainTab_ReportTpg_ElementCmn.Tag, TreeNode)
            ReportElementGroupTreeNode = MainTab_ReportTpg_ContentTvw.GetParentNode(ReportElementTreeNode)
            If ReportElementGroupTreeNode Is ReportTreeViewElementsFolderNode Then
                DataContext.TemplateBasedReport.Elements.Remove(CType(ReportElementTreeNode.Tag, ReportElementStructure))
            Else
                Parent = CType(ReportElementGroupTreeNode.Tag, ReportElementGroupStructure)
                Parent.Elements.Remove(CType(ReportElementTreeNode.Tag, ReportElementStructure))
            End If
            ReloadReportTreeViewElements()
            ' Parent is set only in the group branch. After the rebuild, the old group node is
            ' gone, so the group is selected again through GetNodeByTag; for a top-level element
            ' the folder is selected instead.
            If Parent Is Nothing Then
                ReportTreeViewElementsFolderNode.Selected = True
            Else
                MainTab_ReportTpg_ContentTvw.GetNodeByTag(Parent).Selected = True
            End If
        End Using
    End Sub

#End Region

#End Region

#Region "Elements"

#Region "New Chart (Element)"

    Private Sub MainTab_ReportTpg_ElementsCmn_NewChartElementItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ElementsCmn_NewChartElementItm.Click
        ' Every item in the Elements folder menu calls Report_CreateReportElement with the
        ' Elements folder node as the target, the element's structure type and Nothing. Only the
        ' type argument differs between these handlers.
        Report_CreateReportElement(ReportTreeViewElementsFolderNode, GetType(ChartReportElementStructure), Nothing)
    End Sub

#End Region

#Region "New Image (Element)"

    Private Sub MainTab_ReportTpg_ElementsCmn_NewImageElementItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ElementsCmn_NewImageElementItm.Click
        Report_CreateReportElement(ReportTreeViewElementsFolderNode, GetType(ImageReportElementStructure), Nothing)
    End Sub

#End Region

#Region "New Expression (Element)"

    Private Sub MainTab_ReportTpg_ElementsCmn_NewExpressionElementItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ElementsCmn_NewExpressionElementItm.Click
        Report_CreateReportElement(ReportTreeViewElementsFolderNode, GetType(ExpressionReportElementStructure), Nothing)
    End Sub

#End Region

#Region "New Hyperlink (Element)"

    Private Sub MainTab_ReportTpg_ElementsCmn_NewHyperlinkElementItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ElementsCmn_NewHyperlinkElementItm.Click
        Report_CreateReportElement(ReportTreeViewElementsFolderNode, GetType(HyperlinkReportElementStructure), Nothing)
    End Sub

#End Region

#Region "New Table (Element)"

    Private Sub MainTab_ReportTpg_ElementsCmn_NewTableElementItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ElementsCmn_NewTableElementItm.Click
        Report_CreateReportElement(ReportTreeViewElementsFolderNode, GetType(TableReportElementStructure), Nothing)
    End Sub

#End Region

#Region "New Repeater (Element)"

    Private Sub MainTab_ReportTpg_ElementsCmn_NewRepeaterElementItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ElementsCmn_NewRepeaterElementItm.Click
        Report_CreateReportElement(ReportTreeViewElementsFolderNode, GetType(RepeaterReportElementStructure), Nothing)
    End Sub

#End Region

#Region "New Condition (Element)"

    Private Sub MainTab_ReportTpg_ElementsCmn_NewConditionElementItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ElementsCmn_NewConditionElementItm.Click
        Report_CreateReportElement(ReportTreeViewElementsFolderNode, GetType(ConditionReportElementStructure), Nothing)
    End Sub

#End Region

#Region "New Element Group"

    ''' <summary>
    ''' Appends a new element group named with the localized "new element group" phrase. It then
    ''' rebuilds the Elements branch, selects the new group through ElementGroups.Last, expands the
    ''' folder and moves keyboard focus to the active property grid.
    ''' </summary>
    Private Sub MainTab_ReportTpg_ElementsCmn_NewElementGroupItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ElementsCmn_NewElementGroupItm.Click
        Using DataContext.CreateLock()
            DataContext.TemplateBasedReport.ElementGroups.Add(New ReportElementGroupStructure)
            DataContext.TemplateBasedReport.ElementGroups.Last.CastAs(Of ReportElementGroupStructure).Name = RuntimeContext.Localize("[@Designer.Phrase.General.NewElementGroup@]")
            ReloadReportTreeViewElements()
            ' Selecting the node before focusing the grid matters, because the grid moved into
            ' focus is the one for the current selection.
            MainTab_ReportTpg_ContentTvw.SelectedNode = MainTab_ReportTpg_ContentTvw.GetNodeByTag(DataContext.TemplateBasedReport.ElementGroups.Last)
            ReportTreeViewElementsFolderNode.Expanded = True
            ActiveReportPropertyGrid.Focus()
        End Using
    End Sub

#End Region

#End Region

#Region "ElementGroup"

#Region "ContextMenus"

#Region "ElementGroup"

#Region "New Chart (Element)"

    Private Sub MainTab_ReportTpg_ReportElementGroupCmn_NewChartElementItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ReportElementGroupCmn_NewChartElementItm.Click
        ' In the element-group menu, Tag holds the group's TreeNode. That node is passed as the
        ' target, so the new element is created under that group instead of the Elements folder.
        Report_CreateReportElement(CType(MainTab_ReportTpg_ReportElementGroupCmn.Tag, TreeNode), GetType(ChartReportElementStructure), Nothing)
    End Sub

#End Region

#Region "New Table (Element)"

    Private Sub MainTab_ReportTpg_ReportElementGroupCmn_NewTableElementItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ReportElementGroupCmn_NewTableElementItm.Click
        Report_CreateReportElement(CType(MainTab_ReportTpg_ReportElementGroupCmn.Tag, TreeNode), GetType(TableReportElementStructure), Nothing)
    End Sub

#End Region

#Region "New Image (Element)"

    Private Sub MainTab_ReportTpg_ReportElementGroupCmn_NewImageElementItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ReportElementGroupCmn_NewImageElementItm.Click
        Report_CreateReportElement(CType(MainTab_ReportTpg_ReportElementGroupCmn.Tag, TreeNode), GetType(ImageReportElementStructure), Nothing)
    End Sub

#End Region

#Region "New Expression (Element)"

    Private Sub MainTab_ReportTpg_ReportElementGroupCmn_NewExpressionElementItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ReportElementGroupCmn_NewExpressionElementItm.Click
        Report_CreateReportElement(CType(MainTab_ReportTpg_ReportElementGroupCmn.Tag, TreeNode), GetType(ExpressionReportElementStructure), Nothing)
    End Sub

#End Region

#Region "New Hyperlink (Element)"

    Private Sub MainTab_ReportTpg_ReportElementGroupCmn_NewHyperlinkElementItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ReportElementGroupCmn_NewHyperlinkElementItm.Click
        Report_CreateReportElement(CType(MainTab_ReportTpg_ReportElementGroupCmn.Tag, TreeNode), GetType(HyperlinkReportElementStructure), Nothing)
    End Sub

#End Region

#Region "New Condition (Element)"

    Private Sub MainTab_ReportTpg_ReportElementGroupCmn_NewConditionElementItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ReportElementGroupCmn_NewConditionElementItm.Click
        Report_CreateReportElement(CType(MainTab_ReportTpg_ReportElementGroupCmn.Tag, TreeNode), GetType(ConditionReportElementStructure), Nothing)
    End Sub

#End Region

#Region "New Repeater (Element)"

    Private Sub MainTab_ReportTpg_ReportElementGroupCmn_NewRepeaterElementItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ReportElementGroupCmn_NewRepeaterElementItm.Click
        Report_CreateReportElement(CType(MainTab_ReportTpg_ReportElementGroupCmn.Tag, TreeNode), GetType(RepeaterReportElementStructure), Nothing)
    End Sub

#End Region

#Region "Delete Element Group"

    ''' <summary>
    ''' Deletes the element group whose TreeNode is in the menu's Tag. The group's Elements list is
    ''' cleared first, so its elements are removed along with it and are not moved to the top level.
    ''' The branch is then rebuilt and the Elements folder is selected.
    ''' </summary>
    Private Sub MainTab_ReportTpg_ReportElementGroupCmn_DeleteElementGroupItm_Click(sender As Object, e As EventArgs) Handles MainTab_ReportTpg_ReportElementGroupCmn_DeleteElementGroupItm.Click
        Dim ReportElementGroup As ReportElementGroupStructure = Nothing
        Using DataContext.CreateLock()
            ReportElementGroup = CType(CType(MainTab_ReportTpg_ReportElementGroupCmn.Tag, TreeNode).Tag, ReportElementGroupStructure)
            ReportElementGroup.Elements.Clear()
            DataContext.TemplateBasedReport.ElementGroups.Remove(ReportElementGroup)
            ReloadReportTreeViewElements()
            ReportTreeViewElementsFolderNode.Selected = True
        End Using
    End Sub

#End Region

#End Region

#End Region

#End Region

#End Region

#End Region

#Region "Property Value Committed"

#Region "Report"

    ''' <summary>
    ''' Fires when the report's name is committed in its property grid. It assumes the selected tree
    ''' node is the report node, writes the name wrapped in &lt;b&gt; markup so that node keeps its
    ''' bold look, and refreshes the main form's title, which shows the report name.
    ''' </summary>
    Private Sub MainTab_ReportTpg_ReportPropertyGrd_NameCommitted(pNewName As String) Handles MainTab_ReportTpg_ReportPropertyGrd.NameCommitted
        MainTab_ReportTpg_ContentTvw.SelectedNode.Text = "<b>" & pNewName & "</b>"
        RuntimeContext.MainForm.RefreshTitle()
    End Sub

#End Region

#Region "Parameter"

    ''' <summary>
    ''' Copies the committed parameter name into the selected node's text. This works because the
    ''' grid always edits the selected node's object; a name containing markup is shown as it is.
    ''' </summary>
    Private Sub MainTab_ReportTpg_ParameterPropertyGrd_NameCommitted(pNewName As String) Handles MainTab_ReportTpg_ParameterPropertyGrd.NameCommitted
        MainTab_ReportTpg_ContentTvw.SelectedNode.Text = pNewName
    End Sub

#End Region

#Region "ReportTemplate"

    ''' <summary>
    ''' Besides renaming the tree node, this retitles the open content editor for the same template
    ''' object, if one exists, so the editor title matches the new name.
    ''' </summary>
    Private Sub MainTab_ReportTpg_ReportTemplatePropertyGrd_NameCommitted(pNewName As String) Handles MainTab_ReportTpg_ReportTemplatePropertyGrd.NameCommitted
        MainTab_ReportTpg_ContentTvw.SelectedNode.Text = pNewName
        ContentEditorHost.UpdateContentEditorTitle(MainTab_ReportTpg_ContentTvw.SelectedNode.Tag, pNewName)
    End Sub

#End Region

#Region "ChartReportElement"

    ''' <summary>
    ''' For chart elements, only the tree text changes; the model has already been updated by the
    ''' property grid that raised the event.
    ''' </summary>
    Private Sub MainTab_ReportTpg_ChartReportElementPropertyGrd_NameCommitted(pNewName As String) Handles MainTab_ReportTpg_ChartReportElementPropertyGrd.NameCommitted
        MainTab_ReportTpg_ContentTvw.SelectedNode.Text = pNewName
    End Sub

#End Region

#Region "ExpressionReportElement"

    ''' <summary>
    ''' Updates the selected node's text for an expression element; it assumes SelectedNode is not
    ''' Nothing while the grid is committing.
    ''' </summary>
    Private Sub MainTab_ReportTpg_ExpressionReportElementPropertyGrd_NameCommitted(pNewName As String) Handles MainTab_ReportTpg_ExpressionReportElementPropertyGrd.NameCommitted
        MainTab_ReportTpg_ContentTvw.SelectedNode.Text = pNewName
    End Sub

#End Region

#Region "HyperlinkReportElement"

    ''' <summary>
    ''' Updates the selected node's text for a hyperlink element after a rename.
    ''' </summary>
    Private Sub MainTab_ReportTpg_HyperlinkReportElementPropertyGrd_NameCommitted(pNewName As String) Handles MainTab_ReportTpg_HyperlinkReportElementPropertyGrd.NameCommitted
        MainTab_ReportTpg_ContentTvw.SelectedNode.Text = pNewName
    End Sub

#End Region

#Region "ImageReportElement"

    ''' <summary>
    ''' Updates the selected node's text for an image element; elements with no handler here do not
    ''' refresh their node text on rename.
    ''' </summary>
    Private Sub MainTab_ReportTpg_ImageReportElementPropertyGrd_NameCommitted(pNewName As String) Handles MainTab_ReportTpg_ImageReportElementPropertyGrd.NameCommitted
        MainTab_ReportTpg_ContentTvw.SelectedNode.Text = pNewName
    End Sub

#End Region

#End Region

End Class
End Namespace
