' Runs the report content tree of the designer. A selection picks the matching property grid, a
' right-click opens a context menu, and a double-click opens the content editor. Dragging an
' element from the tree does two things. NodeDragged starts a copy drag that carries a placeholder
' marker in a form that suits the template-based report type. NodeDropped moves the element's
' object between the top-level elements list and element groups. Model changes run under
' DataContext.CreateLock() and are followed by a Reload… call that rebuilds tree nodes from the
' model. Context menus receive their target through their Tag, which is set on right-click and
' read by the item click handlers.
Imports System.IO

Imports QuabeTor.Designer.Io
Imports QuabeTor.Designer.Rendering.GdiPlus
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Platform.Windows
Imports QuabeTor.Designer.Data
Imports QuabeTor.Interop

Namespace Ui

    Partial Friend Class ContentExplorer
        Inherits BaseControl

        ''' <summary>
        ''' Runs under the data-context lock and chooses the property grid from the runtime type of
        ''' the selected node's tag. With no selection, or a node without a tag such as a folder,
        ''' both the grid and the object are Nothing. A tag that matches no branch makes no
        ''' ActivateReportPropertyGrid call.
        ''' </summary>
        Private Sub MainTab_ReportTpg_ContentTvw_SelectedNodeChanged() Handles MainTab_ReportTpg_ContentTvw.SelectedNodeChanged
            Using DataContext.CreateLock()
                ' OrElse short-circuits, so Tag is read only when a node is selected.
                If MainTab_ReportTpg_ContentTvw.SelectedNode Is Nothing OrElse MainTab_ReportTpg_ContentTvw.SelectedNode.Tag Is Nothing Then
                    ActivateReportPropertyGrid(Nothing, Nothing)
                    Exit Sub
                End If

                ' The report grid is given DataContext.Report rather than the node's tag, so it
                ' edits the report held by the data context.
                If TypeOf MainTab_ReportTpg_ContentTvw.SelectedNode.Tag Is ReportStructure Then
                    'Report

                    ActivateReportPropertyGrid(MainTab_ReportTpg_ReportPropertyGrd, DataContext.Report)

                ElseIf TypeOf MainTab_ReportTpg_ContentTvw.SelectedNode.Tag Is ParameterStructure Then
                    'Parameter

                    ActivateReportPropertyGrid(MainTab_ReportTpg_ParameterPropertyGrd, MainTab_ReportTpg_ContentTvw.SelectedNode.Tag)

                ElseIf TypeOf MainTab_ReportTpg_ContentTvw.SelectedNode.Tag Is LocalModuleStructure Then
                    'Module

                    ActivateReportPropertyGrid(MainTab_ReportTpg_LocalModulePropertyGrd, MainTab_ReportTpg_ContentTvw.SelectedNode.Tag)

                ElseIf TypeOf MainTab_ReportTpg_ContentTvw.SelectedNode.Tag Is ReportTemplateStructure Then
                    'Template

                    ActivateReportPropertyGrid(MainTab_ReportTpg_ReportTemplatePropertyGrd, MainTab_ReportTpg_ContentTvw.SelectedNode.Tag)

                ElseIf TypeOf MainTab_ReportTpg_ContentTvw.SelectedNode.Tag Is ReportElementStructure Then
                    'Element

                    Select Case MainTab_ReportTpg_ContentTvw.SelectedNode.Tag.GetType()
                        ' Select Case on GetType() compares exact types, so a subclass of one of
                        ' these element types matches no Case and no grid is activated. A new
                        ' element type needs its own Case and its own grid here.
                        Case GetType(ChartReportElementStructure)
                            ActivateReportPropertyGrid(MainTab_ReportTpg_ChartReportElementPropertyGrd, MainTab_ReportTpg_ContentTvw.SelectedNode.Tag)
                        Case GetType(ExpressionReportElementStructure)
                            ActivateReportPropertyGrid(MainTab_ReportTpg_ExpressionReportElementPropertyGrd, MainTab_ReportTpg_ContentTvw.SelectedNode.Tag)
                        Case GetType(HyperlinkReportElementStructure)
                            ActivateReportPropertyGrid(MainTab_ReportTpg_HyperlinkReportElementPropertyGrd, MainTab_ReportTpg_ContentTvw.SelectedNode.Tag)
                        Case GetType(ImageReportElementStructure)
                            ActivateReportPropertyGrid(MainTab_ReportTpg_ImageReportElementPropertyGrd, MainTab_ReportTpg_ContentTvw.SelectedNode.Tag)
                        Case GetType(TableReportElementStructure)
                            ActivateReportPropertyGrid(MainTab_ReportTpg_TableReportElementPropertyGrd, MainTab_ReportTpg_ContentTvw.SelectedNode.Tag)
                        Case GetType(ConditionReportElementStructure)
                            ActivateReportPropertyGrid(MainTab_ReportTpg_ConditionReportElementPropertyGrd, MainTab_ReportTpg_ContentTvw.SelectedNode.Tag)
                        Case GetType(RepeaterReportElementStructure)
                            ActivateReportPropertyGrid(MainTab_ReportTpg_RepeaterReportElementPropertyGrd, MainTab_ReportTpg_ContentTvw.SelectedNode.Tag)
                    End Select

                ElseIf TypeOf MainTab_ReportTpg_ContentTvw.SelectedNode.Tag Is ReportElementGroupStructure Then
                    'Element group

                    ActivateReportPropertyGrid(MainTab_ReportTpg_ReportElementGroupPropertyGrd, MainTab_ReportTpg_ContentTvw.SelectedNode.Tag)

                End If
            End Using
        End Sub

        ''' <summary>
        ''' Folder nodes are recognised by reference to the stored folder nodes, and item nodes by
        ''' their tag type. The parameter, module and template menus receive the model object in
        ''' Tag. The element-group and element menus receive the TreeNode itself, so their item
        ''' handlers must read Tag accordingly.
        ''' </summary>
        Private Sub MainTab_ReportTpg_ContentTvw_NodeRightClicked(ByVal pNode As TreeNode, ByVal pClickLocation As Point) Handles MainTab_ReportTpg_ContentTvw.NodeRightClicked

            If pNode Is ReportTreeViewParametersFolderNode Then
                'Parameters folder
                MainTab_ReportTpg_ParametersCmn.Show(MainTab_ReportTpg_ContentTvw, pClickLocation)
            ElseIf pNode.Tag IsNot Nothing AndAlso TypeOf pNode.Tag Is ParameterStructure Then
                'Parameter
                MainTab_ReportTpg_ParameterCmn.Tag = pNode.Tag
                ' The parameter kept in the menu's Tag is what DeleteParameterItm_Click later
                ' removes from Report.Parameters.
                MainTab_ReportTpg_ParameterCmn.Show(MainTab_ReportTpg_ContentTvw, pClickLocation)
            ElseIf pNode Is ReportTreeViewModulesFolderNode Then
                'Modules folder
                MainTab_ReportTpg_ModulesCmn.Show(MainTab_ReportTpg_ContentTvw, pClickLocation)
            ElseIf pNode.Tag IsNot Nothing AndAlso TypeOf pNode.Tag Is LocalModuleStructure Then
                'Module
                MainTab_ReportTpg_ModuleCmn.Tag = pNode.Tag
                ' DeleteModuleItm_Click removes exactly this tag from Report.Modules.
                MainTab_ReportTpg_ModuleCmn.Show(MainTab_ReportTpg_ContentTvw, pClickLocation)
            ElseIf pNode Is ReportTreeViewTemplatesFolderNode Then
                'Templates folder
                MainTab_ReportTpg_TemplatesCmn.Show(MainTab_ReportTpg_ContentTvw, pClickLocation)
            ElseIf pNode.Tag IsNot Nothing AndAlso TypeOf pNode.Tag Is ReportTemplateStructure Then
                'Template
                MainTab_ReportTpg_TemplateCmn.Tag = pNode.Tag
                ' The template is kept in the menu's Tag for that menu's item handlers.
                MainTab_ReportTpg_TemplateCmn.Show(MainTab_ReportTpg_ContentTvw, pClickLocation)
            ElseIf pNode Is ReportTreeViewElementsFolderNode Then
                'Elements folder
                MainTab_ReportTpg_ElementsCmn.Show(MainTab_ReportTpg_ContentTvw, pClickLocation)
            ElseIf pNode.Tag IsNot Nothing AndAlso TypeOf pNode.Tag Is ReportElementGroupStructure Then
                'Elements group
                MainTab_ReportTpg_ReportElementGroupCmn.Tag = pNode
                ' The node is stored instead of its tag, so handlers can reach both the group,
                ' through Tag, and the node's place in the tree.
                MainTab_ReportTpg_ReportElementGroupCmn.Show(MainTab_ReportTpg_ContentTvw, pClickLocation)
            ElseIf pNode.Tag IsNot Nothing AndAlso TypeOf pNode.Tag Is ReportElementStructure Then
                'Element
                MainTab_ReportTpg_ElementCmn.Tag = pNode
                ' As with groups, the node itself is handed to the element menu.
                MainTab_ReportTpg_ElementCmn.Show(MainTab_ReportTpg_ContentTvw, pClickLocation)
            End If
        End Sub

        ''' <summary>
        ''' Only modules and templates open in the content editor; double-clicking any other node
        ''' does nothing here.
        ''' </summary>
        Private Sub MainTab_ReportTpg_ContentTvw_NodeDoubleClicked(ByVal pNode As TreeNode) Handles MainTab_ReportTpg_ContentTvw.NodeDoubleClicked
            If pNode.Tag IsNot Nothing AndAlso TypeOf pNode.Tag Is LocalModuleStructure Then
                'Module
                ContentEditorHost.OpenContentEditor(pNode.Tag)
            ElseIf pNode.Tag IsNot Nothing AndAlso TypeOf pNode.Tag Is ReportTemplateStructure Then
                'Template
                ContentEditorHost.OpenContentEditor(pNode.Tag)
            End If
        End Sub

        ''' <summary>
        ''' Only nodes whose tag is a ReportElementStructure may start a drag. Folders, parameters,
        ''' modules and templates are refused, which is what lets NodeDragged cast the tag with
        ''' CType without a type check.
        ''' </summary>
        Private Sub MainTab_ReportTpg_ContentTvw_NodeAllowDrag(ByVal pNode As TreeNode, ByRef pAllow As Boolean) Handles MainTab_ReportTpg_ContentTvw.NodeAllowDrag

            If pNode.Tag Is Nothing OrElse Not TypeOf pNode.Tag Is ReportElementStructure Then
                pAllow = False
            Else
                pAllow = True
            End If

        End Sub

        ''' <summary>
        ''' Rules are checked in order, and the first match decides. The same node is refused, then
        ''' the current parent is refused, and otherwise only an element group or the elements
        ''' folder is accepted.
        ''' </summary>
        Private Sub MainTab_ReportTpg_ContentTvw_NodeAllowDrop(ByVal pDraggedNode As TreeNode, ByVal pDroppedNode As TreeNode, ByRef pAllow As Boolean) Handles MainTab_ReportTpg_ContentTvw.NodeAllowDrop

            'Do not allow dropping on itself
            If pDroppedNode Is pDraggedNode Then
                ' A node dropped on itself would be removed from its parent and then added to
                ' itself.
                pAllow = False
                Exit Sub
            End If

            'Do not allow dropping on the parent
            If pDroppedNode Is MainTab_ReportTpg_ContentTvw.GetParentNode(pDraggedNode) Then
                ' Dropping on the current parent would only remove the element from its list and
                ' add it back to the same list.
                pAllow = False
                Exit Sub
            End If

            ' AndAlso binds tighter than OrElse, so this reads as (the tag is a group) OrElse (the
            ' node is the elements folder). For example, dropping a chart element onto a parameter
            ' node yields False.
            If (pDroppedNode.Tag IsNot Nothing AndAlso TypeOf pDroppedNode.Tag Is ReportElementGroupStructure OrElse pDroppedNode Is ReportTreeViewElementsFolderNode) Then
                pAllow = True
            Else
                pAllow = False
            End If
        End Sub

        ''' <summary>
        ''' Acts only for template-based reports and offers only the Copy effect. Markers follow one
        ''' pattern: %%Code%% for value-like elements, [[Code]] with [[/Code]] for conditions, and
        ''' {{Code}} with {{/Code}} for repeaters. Charts and images become a placeholder picture
        ''' into which GdiPlusRenderer.EncodeImageData places the %%Code%% marker. An element type
        ''' missing from a format's Select Case starts no drag.
        ''' </summary>
        Private Sub MainTab_ReportTpg_ContentTvw_NodeDragged(ByVal pNode As TreeNode) Handles MainTab_ReportTpg_ContentTvw.NodeDragged

            ' Declared outside the branches so that the single Dispose at the end can release
            ' whichever image a branch created.
            Dim vImage As Image = Nothing
            Dim vHtml As String = String.Empty
            Dim vPath As String = String.Empty

            ' TemplateBasedReport is read only after this check confirms that the report is
            ' template-based.
            If TypeOf DataContext.Report Is TemplateBasedReportStructure Then
                ' For MicrosoftExcelReportStructure, hyperlinks go as plain %% text. Charts and
                ' images go as an HTML img tag pointing to a PNG saved in the temporary directory.
                If TypeOf DataContext.TemplateBasedReport Is MicrosoftExcelReportStructure Then
                    Dim vSelectedReportElement As ReportElementStructure = CType(pNode.Tag, ReportElementStructure)
                    Select Case vSelectedReportElement.GetType
                        Case GetType(ExpressionReportElementStructure), GetType(HyperlinkReportElementStructure), GetType(TableReportElementStructure)
                            ' A String passed to DoDragDrop is offered as text. For example, Code
                            ' "Total" gives "%%Total%%".
                            MyBase.DoDragDrop("%%" & vSelectedReportElement.Code & "%%", DragDropEffects.Copy)

                        Case GetType(ChartReportElementStructure)
                            ' A new Guid file name gives each drag its own PNG, so a file from an
                            ' earlier drag is not overwritten.
                            vPath = IoSupporter.GetTemporaryDirectoryPath() & "\" & System.Guid.NewGuid.ToString & ".png"
                            ' Starts from the 512 chart placeholder resource and passes it the
                            ' marker text for this element.
                            vImage = GdiPlusRenderer.EncodeImageData(My.Resources.Image_ChartReportElementPlaceholder_512, "%%" & vSelectedReportElement.Code & "%%")
                            vImage.Save(vPath, Drawing.Imaging.ImageFormat.Png)
                            vHtml = "<img alt='quabetor_762a264c-5a4f-4ecb-b6b4-4d84825102f5' src='file:///" & vPath.Replace("\", "/") & "' />"
                            ' The PNG must already be on disk here, because the target reads the
                            ' file named in the img tag during the drag.
                            MyBase.DoDragDrop(New DataObject(DataFormats.Html, ClipboardSupporter.ConvertToHtmlData(vHtml)), DragDropEffects.Copy)

                        Case GetType(ImageReportElementStructure)
                            vPath = IoSupporter.GetTemporaryDirectoryPath() & "\" & System.Guid.NewGuid.ToString & ".png"
                            vImage = GdiPlusRenderer.EncodeImageData(My.Resources.Image_ImageReportElementPlaceholder_512, "%%" & vSelectedReportElement.Code & "%%")
                            vImage.Save(vPath, Drawing.Imaging.ImageFormat.Png)
                            vHtml = "<img alt='quabetor_762a264c-5a4f-4ecb-b6b4-4d84825102f5' src='file:///" & vPath.Replace("\", "/") & "' />"
                            MyBase.DoDragDrop(New DataObject(DataFormats.Html, ClipboardSupporter.ConvertToHtmlData(vHtml)), DragDropEffects.Copy)

                        Case GetType(ConditionReportElementStructure)
                            ' A condition drops as a ready-made block with an opening and a
                            ' closing marker on separate lines. For example, Code "HasRows" gives
                            ' "[[HasRows]]", a newline, then "[[/HasRows]]", and the user puts the
                            ' content between them.
                            MyBase.DoDragDrop("[[" & vSelectedReportElement.Code & "]]" & Environment.NewLine & "[[/" & vSelectedReportElement.Code & "]]", DragDropEffects.Copy)

                        Case GetType(RepeaterReportElementStructure)
                            ' Repeaters use the same pairing as conditions, with braces instead of
                            ' brackets.
                            MyBase.DoDragDrop("{{" & vSelectedReportElement.Code & "}}" & Environment.NewLine & "{{/" & vSelectedReportElement.Code & "}}", DragDropEffects.Copy)
                    End Select
                End If

                ' For MicrosoftPowerPointReportStructure, hyperlinks become an HTML anchor, and
                ' charts and images go as an in-memory device-independent bitmap rather than a
                ' file. Conditions and repeaters drop only their opening marker.
                If TypeOf DataContext.TemplateBasedReport Is MicrosoftPowerPointReportStructure Then
                    Dim vSelectedReportElement As ReportElementStructure = CType(pNode.Tag, ReportElementStructure)
                    Select Case vSelectedReportElement.GetType
                        Case GetType(ExpressionReportElementStructure), GetType(TableReportElementStructure)
                            MyBase.DoDragDrop("%%" & vSelectedReportElement.Code & "%%", DragDropEffects.Copy)

                        Case GetType(ChartReportElementStructure)
                            vPath = IoSupporter.GetTemporaryDirectoryPath() & "\" & System.Guid.NewGuid.ToString & ".png"
                            vImage = GdiPlusRenderer.EncodeImageData(My.Resources.Image_ChartReportElementPlaceholder_512, "%%" & vSelectedReportElement.Code & "%%")
                            Using vMemoryStream As New MemoryStream()
                                ' The picture is first written as a complete BMP file, because the
                                ' device-independent bitmap format is that file without its
                                ' 14-byte file header.
                                vImage.Save(vMemoryStream, Drawing.Imaging.ImageFormat.Bmp)
                                Using vMemoryStream2 As New MemoryStream()
                                    ' Copying from offset 14 makes the second stream begin at the
                                    ' bitmap info header. For example, a 786,486-byte BMP yields
                                    ' 786,472 bytes. The count comes from Length because GetBuffer
                                    ' can return a buffer that is larger than the data written.
                                    vMemoryStream2.Write(vMemoryStream.GetBuffer(), 14, CInt(vMemoryStream.Length - 14))
                                    ' DoDragDrop returns only when the drag ends, so the streams
                                    ' are disposed by End Using after the target has read them.
                                    MyBase.DoDragDrop(New DataObject("DeviceIndependentBitmap", vMemoryStream2), DragDropEffects.Copy)
                                End Using
                            End Using

                        Case GetType(HyperlinkReportElementStructure)
                            ' The anchor's visible text is the marker, and href is about:blank.
                            ' For example, Code "Link" gives <a href='about:blank'>%%Link%%</a>.
                            vHtml = "<a href='about:blank'>%%" & vSelectedReportElement.Code & "%%</a>"
                            MyBase.DoDragDrop(New DataObject(DataFormats.Html, ClipboardSupporter.ConvertToHtmlData(vHtml)), DragDropEffects.Copy)

                        Case GetType(ImageReportElementStructure)
                            vPath = IoSupporter.GetTemporaryDirectoryPath() & "\" & System.Guid.NewGuid.ToString & ".png"
                            vImage = GdiPlusRenderer.EncodeImageData(My.Resources.Image_ImageReportElementPlaceholder_512, "%%" & vSelectedReportElement.Code & "%%")
                            Using vMemoryStream As New MemoryStream()
                                vImage.Save(vMemoryStream, Drawing.Imaging.ImageFormat.Bmp)
                                Using vMemoryStream2 As New MemoryStream()
                                    vMemoryStream2.Write(vMemoryStream.GetBuffer(), 14, CInt(vMemoryStream.Length - 14))
                                    MyBase.DoDragDrop(New DataObject("DeviceIndependentBitmap", vMemoryStream2), DragDropEffects.Copy)
                                End Using
                            End Using

                        Case GetType(ConditionReportElementStructure)
                            ' Only the opening marker is dropped, unlike the other formats, which
                            ' add the closing one.
                            MyBase.DoDragDrop("[[" & vSelectedReportElement.Code & "]]", DragDropEffects.Copy)

                        Case GetType(RepeaterReportElementStructure)
                            MyBase.DoDragDrop("{{" & vSelectedReportElement.Code & "}}", DragDropEffects.Copy)
                    End Select
                End If

                ' For MicrosoftWordReportStructure, the mapping matches PowerPoint, except that
                ' conditions and repeaters get the full opening and closing pair.
                If TypeOf DataContext.TemplateBasedReport Is MicrosoftWordReportStructure Then
                    Dim vSelectedReportElement As ReportElementStructure = CType(pNode.Tag, ReportElementStructure)
                    Select Case vSelectedReportElement.GetType
                        Case GetType(ExpressionReportElementStructure), GetType(TableReportElementStructure)
                            MyBase.DoDragDrop("%%" & vSelectedReportElement.Code & "%%", DragDropEffects.Copy)

                        Case GetType(ChartReportElementStructure)
                            vPath = IoSupporter.GetTemporaryDirectoryPath() & "\" & System.Guid.NewGuid.ToString & ".png"
                            vImage = GdiPlusRenderer.EncodeImageData(My.Resources.Image_ChartReportElementPlaceholder_512, "%%" & vSelectedReportElement.Code & "%%")
                            Using vMemoryStream As New MemoryStream()
                                vImage.Save(vMemoryStream, Drawing.Imaging.ImageFormat.Bmp)
                                Using vMemoryStream2 As New MemoryStream()
                                    vMemoryStream2.Write(vMemoryStream.GetBuffer(), 14, CInt(vMemoryStream.Length - 14))
                                    MyBase.DoDragDrop(New DataObject("DeviceIndependentBitmap", vMemoryStream2), DragDropEffects.Copy)
                                End Using
                            End Using

                        Case GetType(HyperlinkReportElementStructure)
                            vHtml = "<a href='about:blank'>%%" & vSelectedReportElement.Code & "%%</a>"
                            MyBase.DoDragDrop(New DataObject(DataFormats.Html, ClipboardSupporter.ConvertToHtmlData(vHtml)), DragDropEffects.Copy)

                        Case GetType(ImageReportElementStructure)
                            vPath = IoSupporter.GetTemporaryDirectoryPath() & "\" & System.Guid.NewGuid.ToString & ".png"
                            vImage = GdiPlusRenderer.EncodeImageData(My.Resources.Image_ImageReportElementPlaceholder_512, "%%" & vSelectedReportElement.Code & "%%")
                            Using vMemoryStream As New MemoryStream()
                                vImage.Save(vMemoryStream, Drawing.Imaging.ImageFormat.Bmp)
                                Using vMemoryStream2 As New MemoryStream()
                                    vMemoryStream2.Write(vMemoryStream.GetBuffer(), 14, CInt(vMemoryStream.Length - 14))
                                    MyBase.DoDragDrop(New DataObject("DeviceIndependentBitmap", vMemoryStream2), DragDropEffects.Copy)
                                End Using
                            End Using

                        Case GetType(ConditionReportElementStructure)
                            MyBase.DoDragDrop("[[" & vSelectedReportElement.Code & "]]" & Environment.NewLine & "[[/" & vSelectedReportElement.Code & "]]", DragDropEffects.Copy)

                        Case GetType(RepeaterReportElementStructure)
                            MyBase.DoDragDrop("{{" & vSelectedReportElement.Code & "}}" & Environment.NewLine & "{{/" & vSelectedReportElement.Code & "}}", DragDropEffects.Copy)
                    End Select
                End If

                ' For HtmlReportStructure, the mapping matches Excel, but the img tag has no alt
                ' attribute.
                If TypeOf DataContext.TemplateBasedReport Is HtmlReportStructure Then
                    Dim vSelectedReportElement As ReportElementStructure = CType(pNode.Tag, ReportElementStructure)
                    Select Case vSelectedReportElement.GetType
                        Case GetType(ExpressionReportElementStructure), GetType(HyperlinkReportElementStructure), GetType(TableReportElementStructure)
                            MyBase.DoDragDrop("%%" & vSelectedReportElement.Code & "%%", DragDropEffects.Copy)

                        Case GetType(ChartReportElementStructure)
                            vPath = IoSupporter.GetTemporaryDirectoryPath() & "\" & System.Guid.NewGuid.ToString & ".png"
                            vImage = GdiPlusRenderer.EncodeImageData(My.Resources.Image_ChartReportElementPlaceholder_512, "%%" & vSelectedReportElement.Code & "%%")
                            vImage.Save(vPath, Drawing.Imaging.ImageFormat.Png)
                            vHtml = "<img src='file:///" & vPath.Replace("\", "/") & "' />"
                            MyBase.DoDragDrop(New DataObject(DataFormats.Html, ClipboardSupporter.ConvertToHtmlData(vHtml)), DragDropEffects.Copy)

                        Case GetType(ImageReportElementStructure)
                            vPath = IoSupporter.GetTemporaryDirectoryPath() & "\" & System.Guid.NewGuid.ToString & ".png"
                            vImage = GdiPlusRenderer.EncodeImageData(My.Resources.Image_ImageReportElementPlaceholder_512, "%%" & vSelectedReportElement.Code & "%%")
                            vImage.Save(vPath, Drawing.Imaging.ImageFormat.Png)
                            vHtml = "<img src='file:///" & vPath.Replace("\", "/") & "' />"
                            MyBase.DoDragDrop(New DataObject(DataFormats.Html, ClipboardSupporter.ConvertToHtmlData(vHtml)), DragDropEffects.Copy)

                        Case GetType(ConditionReportElementStructure)
                            MyBase.DoDragDrop("[[" & vSelectedReportElement.Code & "]]" & Environment.NewLine & "[[/" & vSelectedReportElement.Code & "]]", DragDropEffects.Copy)

                        Case GetType(RepeaterReportElementStructure)
                            MyBase.DoDragDrop("{{" & vSelectedReportElement.Code & "}}" & Environment.NewLine & "{{/" & vSelectedReportElement.Code & "}}", DragDropEffects.Copy)
                    End Select
                End If

                ' For CsvReportStructure, only tables and conditions start a drag.
                If TypeOf DataContext.TemplateBasedReport Is CsvReportStructure Then
                    Dim vSelectedReportElement As ReportElementStructure = CType(pNode.Tag, ReportElementStructure)
                    Select Case vSelectedReportElement.GetType
                        Case GetType(TableReportElementStructure)
                            MyBase.DoDragDrop("%%" & vSelectedReportElement.Code & "%%", DragDropEffects.Copy)

                        Case GetType(ConditionReportElementStructure)
                            MyBase.DoDragDrop("[[" & vSelectedReportElement.Code & "]]" & Environment.NewLine & "[[/" & vSelectedReportElement.Code & "]]", DragDropEffects.Copy)
                    End Select
                End If

                ' For XmlReportStructure, only expressions, conditions and repeaters start a drag.
                If TypeOf DataContext.TemplateBasedReport Is XmlReportStructure Then
                    Dim vSelectedReportElement As ReportElementStructure = CType(pNode.Tag, ReportElementStructure)
                    Select Case vSelectedReportElement.GetType
                        Case GetType(ExpressionReportElementStructure)
                            MyBase.DoDragDrop("%%" & vSelectedReportElement.Code & "%%", DragDropEffects.Copy)

                        Case GetType(ConditionReportElementStructure)
                            MyBase.DoDragDrop("[[" & vSelectedReportElement.Code & "]]" & Environment.NewLine & "[[/" & vSelectedReportElement.Code & "]]", DragDropEffects.Copy)

                        Case GetType(RepeaterReportElementStructure)
                            MyBase.DoDragDrop("{{" & vSelectedReportElement.Code & "}}" & Environment.NewLine & "{{/" & vSelectedReportElement.Code & "}}", DragDropEffects.Copy)
                    End Select
                End If
            End If
            ' The image in vImage is disposed after DoDragDrop has returned, since the drop target
            ' uses the saved file or the bitmap stream, not the Image object.
            If vImage IsNot Nothing Then vImage.Dispose()
        End Sub

        ''' <summary>
        ''' Under the lock, moves the dragged element's object from its current parent list to the
        ''' drop target's list and then rebuilds the element nodes. A parent is either the elements
        ''' folder, which stands for TemplateBasedReport.Elements, or a node whose tag is a
        ''' ReportElementGroupStructure, matching what NodeAllowDrop accepts.
        ''' </summary>
        Private Sub MainTab_ReportTpg_ContentTvw_NodeDropped(ByVal pDraggedNode As TreeNode, ByVal pDroppedNode As TreeNode) Handles MainTab_ReportTpg_ContentTvw.NodeDropped
            Using DataContext.CreateLock()
                'Remove dragged element from parent
                If MainTab_ReportTpg_ContentTvw.GetParentNode(pDraggedNode) Is ReportTreeViewElementsFolderNode Then
                    ' Elements directly under the folder node live in the top-level
                    ' TemplateBasedReport.Elements list.
                    DataContext.TemplateBasedReport.Elements.Remove(pDraggedNode.Tag)
                Else
                    ' Any other parent node's tag is cast to ReportElementGroupStructure, and the
                    ' cast throws InvalidCastException if the tag has a different type.
                    CType(MainTab_ReportTpg_ContentTvw.GetParentNode(pDraggedNode).Tag, ReportElementGroupStructure).Elements.Remove(pDraggedNode.Tag)
                End If
                ' The parent is looked up again before this line, because the dragged node leaves
                ' its parent's Nodes here.
                MainTab_ReportTpg_ContentTvw.GetParentNode(pDraggedNode).Nodes.Remove(pDraggedNode)

                'Add dragged element to new parent
                If pDroppedNode Is ReportTreeViewElementsFolderNode Then
                    ' The folder target adds to the top-level list, and a group target adds to
                    ' that group's Elements.
                    DataContext.TemplateBasedReport.Elements.Add(pDraggedNode.Tag)
                Else
                    CType(pDroppedNode.Tag, ReportElementGroupStructure).Elements.Add(pDraggedNode.Tag)
                End If
                ' The target node is expanded before ReloadReportTreeViewElements rebuilds the
                ' nodes.
                pDroppedNode.Expanded = True

                'Reload report tree view
                ReloadReportTreeViewElements()
            End Using
        End Sub

        ''' <summary>
        ''' Removes the parameter stored in the menu's Tag on right-click, rebuilds the parameter
        ''' nodes, and then selects the folder. This leaves no selection on a node for the removed
        ''' parameter.
        ''' </summary>
        Private Sub MainTab_ReportTpg_ParameterCmn_DeleteParameterItm_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MainTab_ReportTpg_ParameterCmn_DeleteParameterItm.Click
            Using DataContext.CreateLock()
                DataContext.Report.Parameters.Remove(MainTab_ReportTpg_ParameterCmn.Tag)

                ReloadReportTreeViewParameters()

                ReportTreeViewParametersFolderNode.Selected = True
            End Using
        End Sub

        ''' <summary>
        ''' The new parameter gets a localized default name and is added inside the lock. vParameter
        ''' is declared outside the Using block so that the reference outlives the lock for
        ''' selecting its node.
        ''' </summary>
        Private Sub MainTab_ReportTpg_ParametersCmn_NewParameterItm_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MainTab_ReportTpg_ParametersCmn_NewParameterItm.Click
            Dim vParameter As ParameterStructure = Nothing

            Using DataContext.CreateLock()
                Dim vReport As ReportStructure = DataContext.Report

                vParameter = New ParameterStructure()
                vParameter.Name = RuntimeContext.Localize("[@Designer.Phrase.General.NewParameter@]")
                vReport.Parameters.Add(vParameter)
            End Using

            '-- RELOAD TREEVIEW --
            ReloadReportTreeViewParameters()
            'TreeView activation
            ReportTreeViewParametersFolderNode.Expanded = True
            ' The reload rebuilds the nodes, so the new node is found through GetNodeByTag, by
            ' reference to the created parameter.
            MainTab_ReportTpg_ContentTvw.SelectedNode = MainTab_ReportTpg_ContentTvw.GetNodeByTag(vParameter)
        End Sub

        ''' <summary>
        ''' Follows the same pattern as deleting a parameter, using the module kept in
        ''' ModuleCmn.Tag. The folder is chosen by setting SelectedNode rather than the node's
        ''' Selected flag.
        ''' </summary>
        Private Sub MainTab_ReportTpg_ModuleCmn_DeleteModuleItm_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MainTab_ReportTpg_ModuleCmn_DeleteModuleItm.Click
            Using DataContext.CreateLock()
                DataContext.Report.Modules.Remove(MainTab_ReportTpg_ModuleCmn.Tag)

                ReloadReportTreeViewModules()

                MainTab_ReportTpg_ContentTvw.SelectedNode = ReportTreeViewModulesFolderNode
            End Using
        End Sub
    End Class

End Namespace
