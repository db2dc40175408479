' Handles events for the report tab and the datasource-browser tab of the ContentExplorer control.
' On the report tab, a name committed in any element property grid is copied onto the selected
' report tree node, and moving the splitter stores the tree panel height in the UI layout
' settings. On the datasource-browser tab, a right-click picks one of four context menus by the
' type of the node's Tag and stores that Tag on the menu. Each menu item's click handler reads the
' Tag back, switches to the report tab and calls Report_CreateReportElement with a lambda that
' fills in the new element. Reads of DataContext, and each Report_CreateReportElement call, happen
' inside a DataContext.CreateLock() Using block.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Data

Namespace Ui
Partial Class ContentExplorer : Inherits BaseControl

#Region "ReportTab"
  ''' <summary>
  ''' Like the other NameCommitted handlers, this writes the new name straight to SelectedNode, so
  ''' it relies on the renamed element's node being the node currently selected in the report tree.
  ''' </summary>
  Private Sub MainTab_ReportTpg_TableReportElementPropertyGrd_NameCommitted(ByVal pNewName As String) Handles MainTab_ReportTpg_TableReportElementPropertyGrd.NameCommitted
    MainTab_ReportTpg_ContentTvw.SelectedNode.Text = pNewName
  End Sub

  Private Sub MainTab_ReportTpg_RepeaterReportElementPropertyGrd_NameCommitted(ByVal pNewName As String) Handles MainTab_ReportTpg_RepeaterReportElementPropertyGrd.NameCommitted
    MainTab_ReportTpg_ContentTvw.SelectedNode.Text = pNewName
  End Sub

  Private Sub MainTab_ReportTpg_ReportElementGroupPropertyGrd_NameCommitted(ByVal pNewName As String) Handles MainTab_ReportTpg_ReportElementGroupPropertyGrd.NameCommitted
    MainTab_ReportTpg_ContentTvw.SelectedNode.Text = pNewName
  End Sub

  Private Sub MainTab_ReportTpg_ConditionReportElementPropertyGrd_NameCommitted(ByVal pNewName As String) Handles MainTab_ReportTpg_ConditionReportElementPropertyGrd.NameCommitted
    MainTab_ReportTpg_ContentTvw.SelectedNode.Text = pNewName
  End Sub

  ''' <summary>
  ''' The node's Tag, not the name, identifies the module to ContentEditorHost, so an editor already
  ''' open for this module can show the new title.
  ''' </summary>
  Private Sub MainTab_ReportTpg_LocalModulePropertyGrd_NameCommitted(ByVal pNewName As String) Handles MainTab_ReportTpg_LocalModulePropertyGrd.NameCommitted
    MainTab_ReportTpg_ContentTvw.SelectedNode.Text = pNewName
    ContentEditorHost.UpdateContentEditorTitle(MainTab_ReportTpg_ContentTvw.SelectedNode.Tag, pNewName)
  End Sub

  Private Sub MainTab_ReportTpg_VerticalSpt_SplitterMoved(ByVal sender As Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles MainTab_ReportTpg_VerticalSpt.SplitterMoved
    ' Layout runs before the height is read below, so the value stored is the panel height after
    ' the move.
    Me.PerformLayouting()

    ' The height passes through DpiContext.Unscale before it is stored, and Convert.ToInt32 turns
    ' the result into the whole number kept under this key.
    UiLayout.SetSetting("ContentExplorer.ReportTreeHeight", Convert.ToInt32(Me.DpiContext.Unscale(MainTab_ReportTpg_ContentPnl.Height)))

    ' The setting is written to the registry on every SplitterMoved event, not only when the
    ' control closes.
    UiLayout.SaveToRegistry()
  End Sub
#End Region

#Region "DatasourceBrowserTab"
  Private Sub MainTab_DatasourceBrowserTpg_FilterFld_ValueChanged() Handles MainTab_DatasourceBrowserTpg_FilterFld.ValueChanged
    ' Every change of the filter value rebuilds the whole datasource tree, not just the affected
    ' nodes.
    ReloadDatasourceBrowserTreeView()
  End Sub

  ''' <summary>
  ''' Chooses a context menu by the runtime type of the node's Tag. Nodes with no Tag, or with a Tag
  ''' of any other type, get no menu. The Tag is stored on the chosen menu because the click
  ''' handlers below read it from the menu's Tag to learn which node was clicked.
  ''' </summary>
  Private Sub MainTab_DatasourceBrowserTpg_ContentTvw_NodeRightClicked(ByVal pNode As TreeNode, ByVal pClickLocation As System.Drawing.Point) Handles MainTab_DatasourceBrowserTpg_ContentTvw.NodeRightClicked
    If pNode.Tag IsNot Nothing AndAlso TypeOf pNode.Tag Is DatasourceFieldReferenceStructure Then
      MainTab_DatasourceBrowserTpg_FieldCmn.Tag = pNode.Tag
      MainTab_DatasourceBrowserTpg_FieldCmn.Show(MainTab_DatasourceBrowserTpg_ContentTvw, pClickLocation)
    ElseIf pNode.Tag IsNot Nothing AndAlso TypeOf pNode.Tag Is DatasourceBrowser_DatasourceContainerInfo Then
      ' The lock covers the reads of DataContext capabilities and the object type while item
      ' visibility is decided and the menu is shown.
      Using DataContext.CreateLock()
        Dim qContainer As DatasourceBrowser_DatasourceContainerInfo = pNode.Tag
        ' AndAlso stops at IsDatasourceObject, so DatasourceObject.Type is read only when the
        ' container wraps an object. This also means the chart and title handlers for this menu
        ' can only be reached for containers that have a DatasourceObject.
        MainTab_DatasourceBrowserTpg_ContainerCmn_NewChartElementItm.Visible = (DataContext.SupportsTemplates AndAlso DataContext.SupportsChartElements AndAlso qContainer.IsDatasourceObject AndAlso qContainer.DatasourceObject.Type.VisualizationReportElementTypeNames.Contains("ChartReportElement"))
        MainTab_DatasourceBrowserTpg_ContainerCmn_NewExpressionElementWithObjectTitleItm.Visible = (DataContext.SupportsExpressionElements AndAlso qContainer.IsDatasourceObject AndAlso qContainer.DatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType.HasTitle))
        MainTab_DatasourceBrowserTpg_ContainerCmn.Tag = pNode.Tag
        ' Layout runs after the Visible flags are set, so it works with the final set of visible
        ' items.
        UiSupporter.LayoutContextMenu(MainTab_DatasourceBrowserTpg_ContainerCmn, Me.DpiContext)
        MainTab_DatasourceBrowserTpg_ContainerCmn.Show(MainTab_DatasourceBrowserTpg_ContentTvw, pClickLocation)
      End Using
    ElseIf pNode.Tag IsNot Nothing AndAlso TypeOf pNode.Tag Is DatasourceBrowser_DatasourceObjectInfo Then
      Using DataContext.CreateLock()
        Dim qObject As DatasourceBrowser_DatasourceObjectInfo = pNode.Tag
        ' Unlike the container menu, there is no IsDatasourceObject check here; object nodes are
        ' expected to always carry a DatasourceObject.
        MainTab_DatasourceBrowserTpg_ObjectCmn_NewChartElementItm.Visible = DataContext.SupportsTemplates AndAlso DataContext.SupportsChartElements AndAlso qObject.DatasourceObject.Type.VisualizationReportElementTypeNames.Contains("ChartReportElement")
        ' The table item is offered only on the object menu, and only when templates and table
        ' elements are supported and the object type lists "TableReportElement".
        MainTab_DatasourceBrowserTpg_ObjectCmn_NewTableElementItm.Visible = DataContext.SupportsTemplates AndAlso DataContext.SupportsTableElements AndAlso qObject.DatasourceObject.Type.VisualizationReportElementTypeNames.Contains("TableReportElement")
        MainTab_DatasourceBrowserTpg_ObjectCmn_NewExpressionElementWithObjectTitleItm.Visible = (DataContext.SupportsExpressionElements AndAlso qObject.DatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType.HasTitle))
        MainTab_DatasourceBrowserTpg_ObjectCmn.Tag = pNode.Tag
        UiSupporter.LayoutContextMenu(MainTab_DatasourceBrowserTpg_ObjectCmn, Me.DpiContext)
        MainTab_DatasourceBrowserTpg_ObjectCmn.Show(MainTab_DatasourceBrowserTpg_ContentTvw, pClickLocation)
      End Using
    ElseIf pNode.Tag IsNot Nothing AndAlso TypeOf pNode.Tag Is DatasourceVariableReferenceStructure Then
      MainTab_DatasourceBrowserTpg_VariableCmn.Tag = pNode.Tag
      MainTab_DatasourceBrowserTpg_VariableCmn.Show(MainTab_DatasourceBrowserTpg_ContentTvw, pClickLocation)
    End If

  End Sub

  ''' <summary>
  ''' Tag payload for container nodes. A container may or may not wrap a datasource object, and
  ''' IsDatasourceObject is derived from DatasourceObject rather than stored, so the two cannot
  ''' disagree.
  ''' </summary>
  Private Class DatasourceBrowser_DatasourceContainerInfo
    Friend Property Name As String = String.Empty
    ''' <summary>
    ''' Assigning Nothing gives the enum its zero value.
    ''' </summary>
    Friend Property Type As DatasourceObjectStructure.DatasourceObjectParentContainerType = Nothing
    ''' <summary>
    ''' Nothing for a Guid is Guid.Empty until the tree loader sets the real id.
    ''' </summary>
    Friend Property DatasourceId As Guid = Nothing
    Friend ReadOnly Property IsDatasourceObject As Boolean
      Get
        Return DatasourceObject IsNot Nothing
      End Get
    End Property
    Friend Property DatasourceObject As DatasourceObjectStructure = Nothing
  End Class

  ''' <summary>
  ''' Tag payload for object nodes. It pairs the object with the id of its datasource, which the
  ''' handlers copy into element references and use to look up the datasource name.
  ''' </summary>
  Private Class DatasourceBrowser_DatasourceObjectInfo
    Friend Property DatasourceId As Guid = Nothing
    Friend Property DatasourceObject As DatasourceObjectStructure = Nothing
  End Class


  ''' <summary>
  ''' Builds an expression element bound to the clicked field. The lambda captures qFieldReference,
  ''' which was read from the menu Tag inside the lock, and Report_CreateReportElement places the
  ''' new element under the report elements folder node.
  ''' </summary>
  Private Sub MainTab_DatasourceBrowserTpg_FieldCmn_NewExpressionElementItm_Click(sender As System.Object, e As System.EventArgs) Handles MainTab_DatasourceBrowserTpg_FieldCmn_NewExpressionElementItm.Click
    Dim qFieldReference As DatasourceFieldReferenceStructure = Nothing
    Using DataContext.CreateLock()
      qFieldReference = MainTab_DatasourceBrowserTpg_FieldCmn.Tag
      MainTab.SelectedTab = MainTab_ReportTpg
      Report_CreateReportElement(ReportTreeViewElementsFolderNode, GetType(ExpressionReportElementStructure),
                                 Sub(pElement As ReportElementStructure)
                                   Dim qExpressionElement As ExpressionReportElementStructure = pElement.CastAs(Of ExpressionReportElementStructure)()
                                   ' Code is passed through GetValidReportElementCode, while Name
                                   ' keeps the raw field name for display.
                                   qExpressionElement.Code = GetValidReportElementCode(qFieldReference.FieldName)
                                   qExpressionElement.Name = qFieldReference.FieldName
                                   ' For a datasource named Sales and a field Amount, the content
                                   ' becomes "[Datasource].[Sales].[Field].[Amount]". The
                                   ' datasource name is looked up from its id at the time the
                                   ' element is filled in.
                                   qExpressionElement.Content =
                                     New ExpressionStructure("[Datasource].[" & DataContext.GetDatasource(qFieldReference.DatasourceId).Name &
                                              "].[Field].[" & qFieldReference.FieldName & "]")
                                 End Sub)
    End Using
  End Sub

  ''' <summary>
  ''' Builds a repeater element with exactly one level, which repeats over the clicked field.
  ''' </summary>
  Private Sub MainTab_DatasourceBrowserTpg_FieldCmn_NewRepeaterElementItm_Click(sender As System.Object, e As System.EventArgs) Handles MainTab_DatasourceBrowserTpg_FieldCmn_NewRepeaterElementItm.Click

    Dim qFieldReference As DatasourceFieldReferenceStructure = Nothing

    Using DataContext.CreateLock()
      qFieldReference = MainTab_DatasourceBrowserTpg_FieldCmn.Tag
      MainTab.SelectedTab = MainTab_ReportTpg
      Report_CreateReportElement(ReportTreeViewElementsFolderNode, GetType(RepeaterReportElementStructure),
                                 Sub(pElement As ReportElementStructure)
                                   Dim qRepeaterElement As RepeaterReportElementStructure = pElement.CastAs(Of RepeaterReportElementStructure)()
                                   qRepeaterElement.Code = GetValidReportElementCode(qFieldReference.FieldName)
                                   qRepeaterElement.Name = qFieldReference.FieldName
                                   qRepeaterElement.Levels.Add(New RepeaterReportElementLevelStructure)
                                   ' Levels.Last is the level added on the line above, so the With
                                   ' block configures that new level.
                                   With qRepeaterElement.Levels.Last
                                     .DatasourceField = qFieldReference.GetClone
                                     ' The level starts unsorted, and its value name is the field
                                     ' name.
                                     .SortOrder = SortOrder.None
                                     .ValueName = qFieldReference.FieldName
                                   End With
                                 End Sub)
    End Using
  End Sub

  ''' <summary>
  ''' Builds a chart for the object wrapped by a container. DatasourceObject is dereferenced without
  ''' a check, which relies on the visibility rule in the right-click handler.
  ''' </summary>
  Private Sub MainTab_DatasourceBrowserTpg_ContainerCmn_NewChartElementItm_Click(sender As System.Object, e As System.EventArgs) Handles MainTab_DatasourceBrowserTpg_ContainerCmn_NewChartElementItm.Click

    Dim qContainer As DatasourceBrowser_DatasourceContainerInfo = Nothing
    Using DataContext.CreateLock()
      qContainer = MainTab_DatasourceBrowserTpg_ContainerCmn.Tag
      MainTab.SelectedTab = MainTab_ReportTpg
      Report_CreateReportElement(ReportTreeViewElementsFolderNode, GetType(ChartReportElementStructure),
                                 Sub(pElement As ReportElementStructure)
                                   Dim qChartElement As ChartReportElementStructure = pElement.CastAs(Of ChartReportElementStructure)()
                                   ' Code is derived from the object's ObjectId, while the display
                                   ' name comes from the object's Name.
                                   qChartElement.Code = GetValidReportElementCode(qContainer.DatasourceObject.ObjectId)
                                   qChartElement.Name = qContainer.DatasourceObject.Name
                                   ' A new reference object is created and filled from the
                                   ' container's DatasourceId and the object's ObjectId, rather
                                   ' than reusing any object held by the container.
                                   qChartElement.DatasourceObject = New DatasourceObjectReferenceStructure
                                   qChartElement.DatasourceObject.DatasourceId = qContainer.DatasourceId
                                   qChartElement.DatasourceObject.ObjectId = qContainer.DatasourceObject.ObjectId
                                 End Sub)
    End Using
  End Sub

  ''' <summary>
  ''' Builds an expression element that shows the title of the container's object.
  ''' </summary>
  Private Sub MainTab_DatasourceBrowserTpg_ContainerCmn_NewExpressionElementWithObjectTitleItm_Click(sender As System.Object, e As System.EventArgs) Handles MainTab_DatasourceBrowserTpg_ContainerCmn_NewExpressionElementWithObjectTitleItm.Click
    Dim qContainer As DatasourceBrowser_DatasourceContainerInfo = Nothing
    Using DataContext.CreateLock()
      qContainer = MainTab_DatasourceBrowserTpg_ContainerCmn.Tag
      MainTab.SelectedTab = MainTab_ReportTpg
      Report_CreateReportElement(ReportTreeViewElementsFolderNode, GetType(ExpressionReportElementStructure),
                                 Sub(pElement As ReportElementStructure)
                                   Dim qExpressionElement As ExpressionReportElementStructure = pElement.CastAs(Of ExpressionReportElementStructure)()
                                   ' The "_Title" suffix is added before validation. For ObjectId
                                   ' Orders the candidate code is Orders_Title, which differs from
                                   ' the Orders a chart for the same object would get.
                                   qExpressionElement.Code = GetValidReportElementCode(qContainer.DatasourceObject.ObjectId & "_Title")
                                   qExpressionElement.Name = qContainer.DatasourceObject.Name
                                   ' For datasource Sales and object Orders, the content becomes
                                   ' "[Datasource].[Sales].[ObjectTitle].[Orders]".
                                   qExpressionElement.Content =
                                     New ExpressionStructure("[Datasource].[" & DataContext.GetDatasource(qContainer.DatasourceId).Name &
                                              "].[ObjectTitle].[" & qContainer.DatasourceObject.ObjectId & "]")
                                 End Sub)
    End Using
  End Sub

  ''' <summary>
  ''' Does the same as the container chart handler, but takes the datasource id and the object from
  ''' the object-node payload.
  ''' </summary>
  Private Sub MainTab_DatasourceBrowserTpg_ObjectCmn_NewChartElementItm_Click(sender As System.Object, e As System.EventArgs) Handles MainTab_DatasourceBrowserTpg_ObjectCmn_NewChartElementItm.Click
    Dim qObject As DatasourceBrowser_DatasourceObjectInfo = Nothing
    Using DataContext.CreateLock()
      qObject = MainTab_DatasourceBrowserTpg_ObjectCmn.Tag
      MainTab.SelectedTab = MainTab_ReportTpg

      Report_CreateReportElement(ReportTreeViewElementsFolderNode, GetType(ChartReportElementStructure),
                                 Sub(pElement As ReportElementStructure)
                                   Dim qChartElement As ChartReportElementStructure = pElement.CastAs(Of ChartReportElementStructure)()
                                   qChartElement.Code = GetValidReportElementCode(qObject.DatasourceObject.ObjectId)
                                   qChartElement.Name = qObject.DatasourceObject.Name
                                   qChartElement.DatasourceObject = New DatasourceObjectReferenceStructure
                                   qChartElement.DatasourceObject.DatasourceId = qObject.DatasourceId
                                   qChartElement.DatasourceObject.ObjectId = qObject.DatasourceObject.ObjectId
                                 End Sub)
    End Using
  End Sub

  ''' <summary>
  ''' Builds a table element bound to the clicked object. The reference is filled the same way as
  ''' for charts: a datasource id plus an ObjectId.
  ''' </summary>
  Private Sub MainTab_DatasourceBrowserTpg_ObjectCmn_NewTableElementItm_Click(sender As System.Object, e As System.EventArgs) Handles MainTab_DatasourceBrowserTpg_ObjectCmn_NewTableElementItm.Click
    Dim qObject As DatasourceBrowser_DatasourceObjectInfo = Nothing

    Using DataContext.CreateLock()
      qObject = MainTab_DatasourceBrowserTpg_ObjectCmn.Tag
      MainTab.SelectedTab = MainTab_ReportTpg

      Report_CreateReportElement(ReportTreeViewElementsFolderNode, GetType(TableReportElementStructure),
                                 Sub(pElement As ReportElementStructure)
                                   Dim qTableElement As TableReportElementStructure = pElement.CastAs(Of TableReportElementStructure)()
                                   qTableElement.Code = GetValidReportElementCode(qObject.DatasourceObject.ObjectId)
                                   qTableElement.Name = qObject.DatasourceObject.Name
                                   qTableElement.DatasourceObject = New DatasourceObjectReferenceStructure
                                   qTableElement.DatasourceObject.DatasourceId = qObject.DatasourceId
                                   qTableElement.DatasourceObject.ObjectId = qObject.DatasourceObject.ObjectId
                                 End Sub)
    End Using
  End Sub

  ''' <summary>
  ''' Title expression for an object node. Code and content follow the container variant, so both
  ''' produce the same candidate code for the same object.
  ''' </summary>
  Private Sub MainTab_DatasourceBrowserTpg_ObjectCmn_NewExpressionElementWithObjectTitleItm_Click(sender As System.Object, e As System.EventArgs) Handles MainTab_DatasourceBrowserTpg_ObjectCmn_NewExpressionElementWithObjectTitleItm.Click
    Dim qObject As DatasourceBrowser_DatasourceObjectInfo = Nothing
    Using DataContext.CreateLock()
      qObject = MainTab_DatasourceBrowserTpg_ObjectCmn.Tag
      MainTab.SelectedTab = MainTab_ReportTpg
      Report_CreateReportElement(ReportTreeViewElementsFolderNode, GetType(ExpressionReportElementStructure),
                                 Sub(pElement As ReportElementStructure)
                                   Dim qExpressionElement As ExpressionReportElementStructure = pElement.CastAs(Of ExpressionReportElementStructure)()
                                   qExpressionElement.Code = GetValidReportElementCode(qObject.DatasourceObject.ObjectId & "_Title")
                                   qExpressionElement.Name = qObject.DatasourceObject.Name
                                   qExpressionElement.Content =
                                     New ExpressionStructure("[Datasource].[" & DataContext.GetDatasource(qObject.DatasourceId).Name &
                                              "].[ObjectTitle].[" & qObject.DatasourceObject.ObjectId & "]")
                                 End Sub)
    End Using
  End Sub

  ''' <summary>
  ''' Builds an expression element bound to the clicked datasource variable.
  ''' </summary>
  Private Sub MainTab_DatasourceBrowserTpg_VariableCmn_NewExpressionElementItm_Click(sender As System.Object, e As System.EventArgs) Handles MainTab_DatasourceBrowserTpg_VariableCmn_NewExpressionElementItm.Click
    Dim qVariableReference As DatasourceVariableReferenceStructure = Nothing
    Using DataContext.CreateLock()
      qVariableReference = MainTab_DatasourceBrowserTpg_VariableCmn.Tag
      MainTab.SelectedTab = MainTab_ReportTpg
      Report_CreateReportElement(ReportTreeViewElementsFolderNode, GetType(ExpressionReportElementStructure),
                                 Sub(pElement As ReportElementStructure)
                                   Dim qExpressionElement As ExpressionReportElementStructure = pElement.CastAs(Of ExpressionReportElementStructure)()
                                   qExpressionElement.Code = GetValidReportElementCode(qVariableReference.VariableName)
                                   qExpressionElement.Name = qVariableReference.VariableName
                                   ' For datasource Sales and variable Region, the content becomes
                                   ' "[Datasource].[Sales].[Variable].[Region]". The variable name
                                   ' is used for both Name and, after validation, Code.
                                   qExpressionElement.Content =
                                     New ExpressionStructure("[Datasource].[" & DataContext.GetDatasource(qVariableReference.DatasourceId).Name &
                                              "].[Variable].[" & qVariableReference.VariableName & "]")
                                 End Sub)
    End Using
  End Sub

#End Region

End Class
End Namespace
