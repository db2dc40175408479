' Builds and filters the report tab's tree view of parameters, modules, templates and elements,
' and swaps the property grid shown beside it. Each reload method takes the data-context lock,
' clears one folder node and refills it with nodes sorted by name, each tagged with its data
' object. Tags are the link to the other methods: focusing, filtering, activating grids and
' creating elements all find nodes or objects through them. Template and element folders are only
' refilled when the report supports templates. FilterReportTreeView and the element reload leave
' the folder nodes themselves in place.
#Region "Imports"

Imports QuabeTor.Interop
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Io

#End Region

Namespace Ui
Partial Class ContentExplorer

  Inherits BaseControl

#Region "Controls"
#End Region

#Region "Event-handler functions"

#Region "Reporting"
#Region "Tree-view"

#Region "Properties"
#End Region

#Region "Functions"
  ''' <summary>
  ''' Refills the parameters folder under the lock and inside the tree's update context, so the tree
  ''' is rebuilt from one consistent view of the report.
  ''' </summary>
  Private Sub ReloadReportTreeViewParameters()
    Dim ParameterNode As TreeNode = Nothing
    Using DataContext.CreateLock
      Using MainTab_ReportTpg_ContentTvw.CreateUpdateContext
        With ReportTreeViewParametersFolderNode.Nodes
          .Clear()
          ' Nodes come out sorted by name regardless of their order in the report, so node
          ' position carries no meaning for the data.
          For Each Parameter As ParameterStructure In (From qParameter As ParameterStructure In DataContext.Report.Parameters Order By qParameter.Name)
            ParameterNode = New TreeNode
            ParameterNode.Text = Parameter.Name
            ParameterNode.Image = My.Resources.Image_Parameter_016
            ParameterNode.Tag = Parameter
            .Add(ParameterNode)
          Next
        End With
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Same pattern as the parameter reload, applied to the report's local modules.
  ''' </summary>
  Private Sub ReloadReportTreeViewModules()
    Dim ModuleNode As TreeNode = Nothing
    Using DataContext.CreateLock
      Using MainTab_ReportTpg_ContentTvw.CreateUpdateContext
        With ReportTreeViewModulesFolderNode.Nodes
          .Clear()
          For Each [Module] As LocalModuleStructure In (From qModule As LocalModuleStructure In DataContext.Report.Modules Order By qModule.Name)
            ModuleNode = New TreeNode
            ModuleNode.Text = [Module].Name
            ModuleNode.Image = My.Resources.Image_VbNet_016
            ModuleNode.Tag = [Module]
            .Add(ModuleNode)
          Next
        End With
      End Using
    End Using
  End Sub

  Private Sub ReloadReportTreeViewTemplates()
    Dim TemplateNode As TreeNode = Nothing
    Using DataContext.CreateLock
      ' Leaving here ends the Using block and releases the lock, but the folder is not cleared, so
      ' any earlier template nodes stay as they were.
      If DataContext.SupportsTemplates = False Then Exit Sub
      Using MainTab_ReportTpg_ContentTvw.CreateUpdateContext
        With ReportTreeViewTemplatesFolderNode.Nodes
          .Clear()
          For Each Template As ReportTemplateStructure In (From qTemplate As ReportTemplateStructure In DataContext.TemplateBasedReport.Templates Order By qTemplate.Name)
            TemplateNode = New TreeNode
            TemplateNode.Text = Template.Name
            ' The icon depends on the report type and, for Excel, on the template's workbook type,
            ' so this call can throw for an unsupported report type.
            TemplateNode.Image = GetReportTreeViewTemplateNodeImage(Template)
            TemplateNode.Tag = Template
            .Add(TemplateNode)
          Next
        End With
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Rebuilds the elements folder: group nodes first, each holding its own elements, then ungrouped
  ''' elements appended after them, each list sorted by name.
  ''' </summary>
  Private Sub ReloadReportTreeViewElements()

    Dim ElementNode As TreeNode = Nothing

    ' Expansion state is lost when nodes are cleared, so it is captured by group object before the
    ' rebuild.
    Dim ExpandedElementGroups As New List(Of ReportElementGroupStructure)

    Using DataContext.CreateLock
      If DataContext.SupportsTemplates = False Then Exit Sub

      'Ermitteln welcher Elementgruppen expanded sind:
      For Each ElementGroupTreeNode As TreeNode In ReportTreeViewElementsFolderNode.Nodes
        ' Only group nodes are recorded; ungrouped element nodes in the same folder are skipped.
        If TypeOf ElementGroupTreeNode.Tag Is ReportElementGroupStructure Then
          If ElementGroupTreeNode.Expanded = True Then
            ExpandedElementGroups.Add(CType(ElementGroupTreeNode.Tag, ReportElementGroupStructure))
          End If
        End If
      Next

      Using MainTab_ReportTpg_ContentTvw.CreateUpdateContext
        ReportTreeViewElementsFolderNode.Nodes.Clear()
        For Each ElementGroup As ReportElementGroupStructure In (From qGroup As ReportElementGroupStructure In DataContext.TemplateBasedReport.ElementGroups Order By qGroup.Name)
          ElementNode = New TreeNode
          ElementNode.Tag = ElementGroup
          ElementNode.Text = ElementGroup.Name
          ElementNode.Image = My.Resources.Image_ReportElementGroup_016
          m_ReportTreeViewElementsFolderNode.Nodes.Add(ElementNode)
          ReloadReportTreeViewElements(ElementNode, ElementGroup.Elements)
        Next
        ReloadReportTreeViewElements(ReportTreeViewElementsFolderNode, DataContext.TemplateBasedReport.Elements)

        For Each ElementGroupTreeNode As TreeNode In ReportTreeViewElementsFolderNode.Nodes
          If TypeOf ElementGroupTreeNode.Tag Is ReportElementGroupStructure Then
            ' Matching uses the group objects, so a group stays expanded only if the same object
            ' is still in the report. Example: groups A (expanded) and B (collapsed) come back
            ' with A expanded and B collapsed.
            If ExpandedElementGroups.Contains(CType(ElementGroupTreeNode.Tag, ReportElementGroupStructure)) Then
              ElementGroupTreeNode.Expanded = True
            End If
          End If
        Next
      End Using
    End Using

  End Sub

  ''' <summary>
  ''' Adds one node per element under the given parent, sorted by name, with an icon picked by the
  ''' element's exact runtime type.
  ''' </summary>
  Private Sub ReloadReportTreeViewElements(ByVal pParentNode As TreeNode, ByVal pElements As IEnumerable(Of ReportElementStructure))

    Dim ElementNode As TreeNode = Nothing

    For Each [Element] As ReportElementStructure In (From qElement As ReportElementStructure In pElements Order By qElement.Name)
      ElementNode = New TreeNode
      With ElementNode
        .Tag = [Element]
        .Text = [Element].Name
        ' The match is on the exact type, so a type not listed here gets no image.
        Select Case [Element].GetType
          Case GetType(ChartReportElementStructure)
            .Image = My.Resources.Image_ReportElement_Chart_016
          Case GetType(ExpressionReportElementStructure)
            .Image = My.Resources.Image_ReportElement_Expression_016
          Case GetType(HyperlinkReportElementStructure)
            .Image = My.Resources.Image_ReportElement_Hyperlink_016
          Case GetType(ConditionReportElementStructure)
            .Image = My.Resources.Image_ReportElement_Condition_016
          Case GetType(ImageReportElementStructure)
            .Image = My.Resources.Image_ReportElement_Image_016
          Case GetType(TableReportElementStructure)
            .Image = My.Resources.Image_ReportElement_Table_016
          Case GetType(RepeaterReportElementStructure)
            .Image = My.Resources.Image_ReportElement_Repeater_016
        End Select
      End With
      pParentNode.Nodes.Add(ElementNode)
    Next

  End Sub

  ''' <summary>
  ''' Does nothing if no node carries the given tag; otherwise expands its ancestors, selects it and
  ''' switches to the report tab.
  ''' </summary>
  Friend Sub FocusReportTreeViewNode(ByVal pTag As Object)
    With MainTab_ReportTpg_ContentTvw
      Dim Node As TreeNode = .GetNodeByTag(pTag)
      If Node Is Nothing = False Then
        .ExpandToNode(Node)
        .SelectedNode = Node
        MainTab.SelectedTab = MainTab_ReportTpg
      End If
    End With
  End Sub

  ''' <summary>
  ''' Picks a template icon from the report type; Excel reports also look at the template's workbook
  ''' file type.
  ''' </summary>
  Private Function GetReportTreeViewTemplateNodeImage(ByVal pTemplate As ReportTemplateStructure) As System.Drawing.Image
    Select Case DataContext.TemplateBasedReport.GetType

      Case GetType(MicrosoftExcelReportStructure)

        ' An Excel workbook type other than the two below leaves this Select, and the method then
        ' throws.
        Select Case IoSupporter.GetMicrosoftExcelWorkbookFileType(pTemplate)

          Case FileType.MicrosoftExcelWorkbook
            Return My.Resources.Image_MicrosoftExcel_016

          Case FileType.MicrosoftExcelMacroEnabledWorkbook
            Return My.Resources.Image_MicrosoftExcelWithMacros_016

        End Select

      Case GetType(MicrosoftPowerPointReportStructure)
        Return My.Resources.Image_MicrosoftPowerPoint_016

      Case GetType(MicrosoftWordReportStructure)
        Return My.Resources.Image_MicrosoftWord_016

      Case GetType(HtmlReportStructure)
        Return My.Resources.Image_HtmlPage_016

      Case GetType(CsvReportStructure)
        Return My.Resources.Image_Csv_016

      Case GetType(XmlReportStructure)
        Return My.Resources.Image_Xml_016

    End Select
    ' Reached for any report type not listed above.
    Throw New Exception("An image for the report template of reports of type '" & DataContext.TemplateBasedReport.GetType.Name & "' cannot be evaluated.")
  End Function

  ''' <summary>
  ''' Shows or hides tagged nodes by a case-insensitive substring match of the filter field; an
  ''' empty filter shows every node again.
  ''' </summary>
  Private Sub FilterReportTreeView()

    Dim FilterString As String = MainTab_ReportTpg_ContentPnl_FilterFld.Value.ToLower

    'Setting the visibility of the elements:
    For Each Node As TreeNode In MainTab_ReportTpg_ContentTvw.GetAllNodes()
      ' Folder nodes have no tag and are never hidden here.
      If Node.Tag Is Nothing = False Then
        If FilterString = String.Empty Then
          Node.Visible = True
        Else
          If TypeOf Node.Tag Is LocalModuleStructure Then
            If CType(Node.Tag, LocalModuleStructure).Name.ToLower.Contains(FilterString) Then
              Node.Visible = True
            Else
              Node.Visible = False
            End If
          End If
          If TypeOf Node.Tag Is ParameterStructure Then
            If CType(Node.Tag, ParameterStructure).Name.ToLower.Contains(FilterString) Then
              Node.Visible = True
            Else
              Node.Visible = False
            End If
          End If
          If TypeOf Node.Tag Is ReportTemplateStructure Then
            If CType(Node.Tag, ReportTemplateStructure).Name.ToLower.Contains(FilterString) Then
              Node.Visible = True
            Else
              Node.Visible = False
            End If
          End If
          If TypeOf Node.Tag Is ReportElementStructure Then
            With CType(Node.Tag, ReportElementStructure)
              ' Elements also match on their Code text, so a filter can find an element by its
              ' content and not only by its name.
              If .Name.ToLower.Contains(FilterString) OrElse .Code.ToLower.Contains(FilterString) Then
                Node.Visible = True
              Else
                Node.Visible = False
              End If
            End With
          End If
          If TypeOf Node.Tag Is ChartReportElementStructure Then
            With CType(Node.Tag, ChartReportElementStructure)
              ' Only makes a hidden node visible again, so a chart matching on name or code stays
              ' shown. Example: filter "sales" shows a chart named "Overview" whose datasource
              ' ObjectId contains "Sales".
              If Node.Visible = False AndAlso .DatasourceObject Is Nothing = False AndAlso .DatasourceObject.ObjectId.ToLower.Contains(FilterString) Then
                Node.Visible = True
              End If
            End With
          End If
        End If
      End If
    Next

    'Ensuring visibility of the element group nodes:
    For Each Node As TreeNode In MainTab_ReportTpg_ContentTvw.GetAllNodes
      If Node.Tag Is Nothing = False AndAlso TypeOf Node.Tag Is ReportElementGroupStructure Then
        ' A group stays visible if any child is visible, or if its own name matches even when none
        ' of its elements do.
        If FilterString = String.Empty OrElse Node.HasVisibleChildNode = True Then
          Node.Visible = True
        Else
          If CType(Node.Tag, ReportElementGroupStructure).Name.ToLower.Contains(FilterString) Then
            Node.Visible = True
          Else
            Node.Visible = False
          End If
        End If
      End If
    Next

    'Gegebenenfalls SelectedNode neu setzen:
    If MainTab_ReportTpg_ContentTvw.SelectedNode Is Nothing OrElse MainTab_ReportTpg_ContentTvw.SelectedNode.Visible = False Then
      ' The flag makes ActivateReportPropertyGrid skip FocusFirstEditor while it is set, so the
      ' filter field keeps the keyboard focus.
      SuppressFocusFirstPropertyGridEditor = True
      MainTab_ReportTpg_ContentTvw.SelectedNode = MainTab_ReportTpg_ContentTvw.Nodes.FirstOrDefault
      SuppressFocusFirstPropertyGridEditor = False
    End If

  End Sub
#End Region

#End Region

#Region "Properties"
  ''' <summary>
  ''' Returns every PropertyGrid placed directly in the grid panel; other controls there are
  ''' ignored.
  ''' </summary>
  Private Function GetAllReportPropertyGrids() As IEnumerable(Of PropertyGrid)
    Dim Grids As New List(Of PropertyGrid)
    For Each ItemObject As Object In MainTab_ReportTpg_PropertyGridPnl.Controls
      If TypeOf ItemObject Is PropertyGrid Then
        Grids.Add(CType(ItemObject, PropertyGrid))
      End If
    Next
    Return Grids
  End Function

  ''' <summary>
  ''' Switches the visible property grid; the current grid's entity is saved first so edits in the
  ''' grid being left are not lost.
  ''' </summary>
  Private Sub ActivateReportPropertyGrid(ByVal pGrid As PropertyGrid, ByVal pEntity As EntityStructure)

    If ActiveReportPropertyGrid Is Nothing = False Then
      Using DataContext.CreateLock
        ActiveReportPropertyGrid.SaveEntity()
      End Using
    End If

    ' A Nothing grid hides all grids and shows the placeholder label instead.
    If pGrid Is Nothing Then
      MainTab_ReportTpg_PropertyGridPlaceholderLbl.Visible = True
      For Each Grid As PropertyGrid In GetAllReportPropertyGrids()
        Grid.Visible = False
      Next
      ActiveReportPropertyGrid = Nothing
    Else
      ' The entity is set before showing and layouting, so layout is done for the new entity's
      ' editors.
      pGrid.SetEntity(pEntity)
      pGrid.Visible = True
      pGrid.PerformLayouting()
      For Each Grid As PropertyGrid In GetAllReportPropertyGrids()
        If Grid Is pGrid = False Then
          Grid.Visible = False
        End If
      Next
      MainTab_ReportTpg_PropertyGridPlaceholderLbl.Visible = False
      ActiveReportPropertyGrid = pGrid
      If SuppressFocusFirstPropertyGridEditor = False Then pGrid.FocusFirstEditor()
    End If

  End Sub
#End Region

#Region "Functions"

  ''' <summary>
  ''' Creates an element of the given type, adds it to the report or to a group, rebuilds the tree
  ''' and selects the new node. pType needs a parameterless constructor and must derive from
  ''' ReportElementStructure, or the cast fails.
  ''' </summary>
  Private Sub Report_CreateReportElement(ByVal pParentNode As TreeNode, ByVal pType As Type, ByVal pInitializer As Action(Of ReportElementStructure))

    Dim NewElement As ReportElementStructure = Nothing

    Using DataContext.CreateLock
      NewElement = CType(Activator.CreateInstance(pType), ReportElementStructure)
      NewElement.Name = RuntimeContext.Localize("[@Designer.Phrase.General.NewElement@]")

      'Fügt ein Table-Element eine erste, leere Condition-Spalte ein:
      If pType Is GetType(TableReportElementStructure) Then
        With NewElement.CastAs(Of TableReportElementStructure)()
          .CellSettings.Add(New TableReportElementDataTableCellSettingsStructure)
          .CellSettings.Last.Selector = TableReportElementDataTableCellSettingsStructure.TableReportElementDataTableCellSettingsCellSelector.ByCustomCondition
        End With
      End If

      ' The initializer runs after the defaults, so it can override the name or the table's first
      ' cell settings.
      If pInitializer Is Nothing = False Then pInitializer.Invoke(NewElement)

      ' The elements folder means an ungrouped element; any other parent must carry a group as its
      ' tag, or the cast fails.
      If pParentNode Is ReportTreeViewElementsFolderNode Then
        DataContext.Report.CastAs(Of TemplateBasedReportStructure)().Elements.Add(NewElement)
      Else
        CType(pParentNode.Tag, ReportElementGroupStructure).Elements.Add(NewElement)
      End If

      ' The whole elements folder is rebuilt so the new node appears in name order, with group
      ' expansion kept.
      ReloadReportTreeViewElements()
      MainTab_ReportTpg_ContentTvw.SelectedNode = MainTab_ReportTpg_ContentTvw.GetNodeByTag(NewElement)
      ' These steps use ActiveReportPropertyGrid without a check, so they expect a grid to be
      ' active once the new node is selected.
      ActiveReportPropertyGrid.SaveEntity()
      MainTab_ReportTpg_ContentTvw.ExpandToNode(MainTab_ReportTpg_ContentTvw.SelectedNode)
      ActiveReportPropertyGrid.Focus()
    End Using

  End Sub
#End Region

#End Region

#End Region

End Class
End Namespace
