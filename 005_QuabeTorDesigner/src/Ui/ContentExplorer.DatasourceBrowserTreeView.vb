' Builds the content explorer's datasource browser tree from the data context's datasource caches,
' filtered by the lowercased text of the browser's filter field. It also handles two user events:
' switching the main tab and editing the report filter field. For each datasource the rebuild
' creates a bold root node holding Fields, Objects, Reports and Variables folders, and adds most
' folders and the root only when they end up with visible children. Objects are grouped under
' container nodes that are collected in two passes over the cache's objects. Two dictionaries hold
' these containers for one datasource at a time and are emptied before the next.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime

Namespace Ui
Partial Friend Class ContentExplorer
    Inherits BaseControl

#Region "Runtime"
    ''' <summary>
    ''' Clears the datasource browser tree view and refills it, giving one root per datasource
    ''' cache, sorted by datasource name; the filter text decides which leaves appear.
    ''' </summary>
    Private Sub ReloadDatasourceBrowserTreeView()
        Dim reportNode As TreeNode = Nothing
        Dim fieldsFolderNode As TreeNode = Nothing
        Dim fieldNode As TreeNode = Nothing
        Dim objectsFolderNode As TreeNode = Nothing
        Dim objectNode As TreeNode = Nothing
        Dim reportsFolderNode As TreeNode = Nothing
        Dim variablesFolderNode As TreeNode = Nothing
        Dim variableNode As TreeNode = Nothing
        ' Both fonts are disposed at the end of this method.
        Dim normalFont As New Font(Me.Font.Name, Me.Font.Size, FontStyle.Regular)
        Dim boldFont As New Font(Me.Font.Name, Me.Font.Size, FontStyle.Bold)
        Dim datasourceContainers As New Dictionary(Of String, DatasourceBrowser_DatasourceContainerInfo)
        Dim datasourceContainerNode As TreeNode = Nothing
        Dim tmpDatasourceNodes As New Dictionary(Of String, TreeNode)
        Dim datasourceObjectNode As TreeNode = Nothing
        ' Both this text and every candidate name are lowercased, so the filter is a
        ' case-insensitive substring match; for example, "Cust" becomes "cust" and matches a field
        ' named "CustomerId".
        Dim searchText = MainTab_DatasourceBrowserTpg_FilterFld.Value.ToLower
        Dim datasourceImage = My.Resources.Image_Datasource_016
        Dim reportImage = My.Resources.Image_Report_016
        Dim folderImage = My.Resources.Image_Folder_016
        Dim variableImage = My.Resources.Image_Variable_016
        Dim fieldImage = My.Resources.Image_DatasourceField_016
        Dim datasourceObjectImage = My.Resources.Image_DatasourceElement_016
        Dim datasourceFolderImage = My.Resources.Image_DatasourceSheet_016
        Dim datasourceTableFolderImage = My.Resources.Image_Folder_016

        ' The whole clear-and-rebuild, including expanding nodes for an active search, runs inside
        ' this update context, which is disposed at End Using.
        Using MainTab_DatasourceBrowserTpg_ContentTvw.CreateUpdateContext()
            With MainTab_DatasourceBrowserTpg_ContentTvw.Nodes
                .Clear()
                For Each datasourceCache In DataContext.DatasourceCaches.Select(Function(qDatasourceCache) qDatasourceCache).OrderBy(Function(qDatasourceCache) qDatasourceCache.Datasource.Name)
                    'Datasource

                    reportNode = New TreeNode
                    reportNode.Text = "<b>" & datasourceCache.Datasource.Name & "</b>"
                    reportNode.Image = datasourceImage

                    '   Fields
                    fieldsFolderNode = New TreeNode
                    With fieldsFolderNode
                        .Text = "<b>" & RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.DatasourceBrowser.ContentTvw.FieldsNode.Title@]")
                        .Image = folderImage
                    End With

                    '       Fields
                    For Each fieldName In datasourceCache.FieldNames.Select(Function(qFieldName) qFieldName).OrderBy(Function(qFieldName) qFieldName)
                        ' An empty filter lets every field through; otherwise only fields whose
                        ' lowercased name contains the filter text get a node.
                        If searchText = String.Empty OrElse fieldName.ToLower.Contains(searchText) Then
                            fieldNode = New TreeNode
                            fieldNode.Text = fieldName
                            fieldNode.Image = fieldImage
                            ' The tag keeps the datasource id together with the field name, so the
                            ' node identifies the field without relying on its display text.
                            fieldNode.Tag = New DatasourceFieldReferenceStructure
                            With CType(fieldNode.Tag, DatasourceFieldReferenceStructure)
                                .DatasourceId = datasourceCache.Datasource.Id
                                .FieldName = fieldName
                            End With
                            fieldsFolderNode.Nodes.Add(fieldNode)
                        End If
                    Next
                    ' When the filter removes every field, the Fields folder is left out instead
                    ' of being shown empty.
                    If fieldsFolderNode.HasVisibleChildNode Then reportNode.Nodes.Add(fieldsFolderNode)

                    '   Objects
                    objectsFolderNode = New TreeNode
                    With objectsFolderNode
                        .Text = "<b>" & RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.DatasourceBrowser.ContentTvw.ObjectsNode.Title@]")
                        .Image = folderImage
                    End With

                    '       Container-Type Container nodes
                    datasourceContainers.Clear()
                    ' First pass: each object whose ContainerType is Sheet becomes a container
                    ' keyed by its ObjectId and keeps the object itself. Two sheets with the same
                    ' ObjectId would make Dictionary.Add throw.
                    For Each datasourceContainer In datasourceCache.Objects.Select(Function(qObject) qObject).Where(Function(qObject) qObject.ContainerType = DatasourceObjectStructure.DatasourceObjectContainerType.Sheet)
                        datasourceContainers.Add(datasourceContainer.ObjectId, New DatasourceBrowser_DatasourceContainerInfo)
                        With datasourceContainers(datasourceContainer.ObjectId)
                            .Name = datasourceContainer.Name
                            .Type = DatasourceObjectStructure.DatasourceObjectParentContainerType.Sheet
                            .DatasourceId = datasourceCache.Datasource.Id
                            .DatasourceObject = datasourceContainer
                        End With
                    Next
                    '       Regular container collected from Objects
                    For Each datasourceObject In datasourceCache.Objects.Select(Function(qObject) qObject).Where(Function(qObject) qObject.ParentContainerType <> DatasourceObjectStructure.DatasourceObjectParentContainerType.None)
                        ' Second pass: any object that names a parent container registers that
                        ' parent unless the key already exists. Running the sheet pass first means
                        ' a parent that is a sheet keeps the data set there, without its
                        ' DatasourceObject, and is not overwritten here.
                        If datasourceContainers.ContainsKey(datasourceObject.ParentContainerId) = False Then
                            datasourceContainers.Add(datasourceObject.ParentContainerId, New DatasourceBrowser_DatasourceContainerInfo)
                            With datasourceContainers(datasourceObject.ParentContainerId)
                                .Name = datasourceObject.ParentContainerName
                                .Type = datasourceObject.ParentContainerType
                                .DatasourceId = datasourceCache.Datasource.Id
                            End With
                        End If
                    Next
                    '       Create
                    For Each datasourceContainer In datasourceContainers.OrderBy(Function(qPair) qPair.Value.Type).ThenBy(Function(qPair) qPair.Value.Name)
                        ' One node per container, in Type order and then by Name; this order is
                        ' repeated when the containers are attached further down.
                        datasourceContainerNode = New TreeNode
                        With datasourceContainerNode
                            Select Case datasourceContainer.Value.Type
                                ' Sheets and custom folders each get their own image; a container
                                ' of any other type gets no image.
                                Case DatasourceObjectStructure.DatasourceObjectParentContainerType.Sheet : .Image = datasourceFolderImage
                                Case DatasourceObjectStructure.DatasourceObjectParentContainerType.CustomFolder : .Image = datasourceTableFolderImage
                            End Select
                            .Text = datasourceContainer.Value.Name
                            .Tag = datasourceContainer.Value
                        End With

                        ' The node is indexed by the container key so objects can find their
                        ' parent node. Because the dictionary is cleared after each datasource,
                        ' the same key may appear again in another datasource.
                        tmpDatasourceNodes.Add(datasourceContainer.Key, datasourceContainerNode)
                    Next

                    '       Objects
                    For Each datasourceObject In datasourceCache.Objects.Select(Function(qObject) qObject).Where(Function(qObject) qObject.ContainerType = DatasourceObjectStructure.DatasourceObjectContainerType.None).OrderBy(Function(qObject) qObject.Name)
                        ' With a filter active, an object is skipped only when none of its name
                        ' (Nothing counts as empty), ObjectId or type name contains the filter
                        ' text. Objects whose ContainerType is not None never reach this loop.
                        If searchText <> String.Empty AndAlso ((If(datasourceObject.Name Is Nothing, String.Empty, datasourceObject.Name).ToLower.Contains(searchText) = False AndAlso
                                                                datasourceObject.ObjectId.ToLower.Contains(searchText) = False AndAlso
                                                                datasourceObject.Type.Name.ToLower.Contains(searchText) = False)) Then
                            Continue For
                        End If
                        datasourceObjectNode = New TreeNode
                        With datasourceObjectNode
                            .Image = datasourceObjectImage
                            ' Display text follows the form "Name (TypeName: ObjectId)"; for
                            ' example, "Total (Cell: A1)".
                            .Text = datasourceObject.Name & " (" & datasourceObject.Type.Name & ": " & datasourceObject.ObjectId & ")"
                            .Tag = New DatasourceBrowser_DatasourceObjectInfo
                            With CType(.Tag, DatasourceBrowser_DatasourceObjectInfo)
                                .DatasourceId = datasourceCache.Datasource.Id
                                .DatasourceObject = datasourceObject
                            End With

                            ' An object without a parent container goes straight into the Objects
                            ' folder. Otherwise the parent's node already exists from the container
                            ' passes above, keyed by ParentContainerId.
                            If datasourceObject.ParentContainerType = DatasourceObjectStructure.DatasourceObjectParentContainerType.None Then
                                objectsFolderNode.Nodes.Add(datasourceObjectNode)
                            Else
                                ' This lookup always finds a key, because the second container
                                ' pass registered every ParentContainerId of objects whose parent
                                ' type is not None.
                                tmpDatasourceNodes(datasourceObject.ParentContainerId).Nodes.Add(datasourceObjectNode)
                            End If
                        End With
                    Next

                    '       Containers
                    For Each datasourceContainer In datasourceContainers.OrderBy(Function(qPair) qPair.Value.Type).ThenBy(Function(qPair) qPair.Value.Name)
                        ' A container is attached when it received object nodes. During a search
                        ' it is also attached when it comes from the sheet pass
                        ' (IsDatasourceObject) and its name or ObjectId matches; for example, with
                        ' filter "inv", a sheet named "Invoices" with no matching objects is still
                        ' listed. A folder registered only as a parent has no such fallback.
                        If tmpDatasourceNodes(datasourceContainer.Key).Nodes.Count > 0 OrElse
                       (searchText <> String.Empty AndAlso
                        datasourceContainer.Value.IsDatasourceObject AndAlso
                        (If(datasourceContainer.Value.Name Is Nothing, String.Empty, datasourceContainer.Value.Name).ToLower.Contains(searchText) OrElse
                         datasourceContainer.Value.DatasourceObject.ObjectId.ToLower.Contains(searchText))) Then
                            objectsFolderNode.Nodes.Add(tmpDatasourceNodes(datasourceContainer.Key))
                        End If
                    Next
                    ' Emptying both dictionaries keeps this datasource's containers out of the
                    ' next datasource's tree and prevents duplicate-key errors in Add.
                    tmpDatasourceNodes.Clear()
                    datasourceContainers.Clear()
                    If objectsFolderNode.HasVisibleChildNode Then reportNode.Nodes.Add(objectsFolderNode)

                    '   Reports
                    reportsFolderNode = New TreeNode
                    With reportsFolderNode
                        .Text = "<b>" & RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.DatasourceBrowser.ContentTvw.ReportsNode.Title@]")
                        .Image = folderImage
                    End With
                    reportNode.Nodes.Add(reportsFolderNode)
                    ' Unlike the other folders, the Reports folder is always added to the root,
                    ' and its visibility is set from whether it has visible children.
                    reportsFolderNode.Visible = reportsFolderNode.HasVisibleChildNode

                    '   Variables
                    variablesFolderNode = New TreeNode
                    With variablesFolderNode
                        .Text = "<b>" & RuntimeContext.Localize("[@Designer.Ui.ContentExplorer.DatasourceBrowser.ContentTvw.VariablesNode.Title@]")
                        .Image = folderImage
                    End With

                    '       Variables
                    For Each variableName In datasourceCache.VariableNames.Select(Function(qVariableName) qVariableName).OrderBy(Function(qVariableName) qVariableName)
                        ' Variables use the same empty-or-substring filter as fields.
                        If searchText = String.Empty OrElse variableName.ToLower.Contains(searchText) Then
                            variableNode = New TreeNode
                            variableNode.Text = variableName
                            variableNode.Image = variableImage
                            variableNode.Tag = New DatasourceVariableReferenceStructure
                            With CType(variableNode.Tag, DatasourceVariableReferenceStructure)
                                .DatasourceId = datasourceCache.Datasource.Id
                                .VariableName = variableName
                            End With
                            variablesFolderNode.Nodes.Add(variableNode)
                        End If
                    Next
                    If variablesFolderNode.HasVisibleChildNode Then reportNode.Nodes.Add(variablesFolderNode)

                    ' A datasource whose folders all end up empty after filtering gets no root
                    ' node at all.
                    If reportNode.HasVisibleChildNode Then .Add(reportNode)
                Next

                '   Expand nodes if search is active
                If searchText <> String.Empty Then
                    ' During a search every node that has children is expanded, so all matching
                    ' leaves are visible without the user opening folders.
                    For Each node In MainTab_DatasourceBrowserTpg_ContentTvw.GetAllNodes
                        If node.Nodes.Count <> 0 Then node.Expanded = True
                    Next
                End If
            End With
        End Using
        normalFont.Dispose()
        boldFont.Dispose()
    End Sub

#End Region

#Region "[User events]"
    Private Sub MainTab_SelectedIndexChanged(sender As Object, e As EventArgs) Handles MainTab.SelectedIndexChanged
        ' The handler does nothing unless the tab control has focus, so a tab change made while
        ' the control is not focused does not trigger layouting or move focus.
        If MainTab.Focused = False Then Exit Sub

        ' Index 0 is the report tab and index 1 is the datasource browser; each lays out its page
        ' and focuses its main input. Any other index does nothing.
        Select Case MainTab.SelectedIndex
            Case 0
                PerformReportLayouting()
                MainTab_ReportTpg_ContentTvw.Focus()
            Case 1
                PerformDatasourceBrowserLayouting()
                MainTab_DatasourceBrowserTpg_FilterFld.Focus()
        End Select
    End Sub
#End Region

#Region "Filter datasource fields"
    ''' <summary>
    ''' Every change to the report filter field's value runs FilterReportTreeView straight away.
    ''' </summary>
    Private Sub MainTab_ReportTpg_ContentPnl_FilterFld_ValueChanged() Handles MainTab_ReportTpg_ContentPnl_FilterFld.ValueChanged
        FilterReportTreeView()
    End Sub
#End Region

End Class
End Namespace
