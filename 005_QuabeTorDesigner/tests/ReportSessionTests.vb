Imports System.Drawing
Imports System.Reflection
Imports System.Text
Imports QuabeTor.Designer.Connectors
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Ui
Imports QuabeTor.Interop

' One window thread at a time: Mono's WinForms driver is not safe for forms on parallel threads.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens a report from the (loopback) DesignerService the way the designer's start does, and works
''' on it through the content tree (its events as ContentExplorer joins them, its context menus),
''' the editors and dialogs, and saving back to the service.
''' </summary>
<Collection("DataContext")>
Public Class ReportSessionTests
    Implements IDisposable

    Private ReadOnly Server As New DesignerServiceListener()
    Private ReadOnly Host As New BaseForm() With {.StartPosition = System.Windows.Forms.FormStartPosition.Manual, .Bounds = New Rectangle(0, 0, 1000, 700)}
    Private Explorer As ContentExplorer
    Private Editors As ContentEditorHost

    Public Sub New()
        Dim lReport As New HtmlReportStructure With {.Name = "Sales"}
        Dim lGroup As New ReportElementGroupStructure With {.Name = "Group"}
        lReport.Elements.Add(New ExpressionReportElementStructure With {.Code = "Total", .Name = "Total"})
        lReport.Elements.Add(New ImageReportElementStructure With {.Code = "Logo", .Name = "Logo"})
        lReport.Templates.Add(New ReportTemplateStructure With {.Name = "Page", .Content = Encoding.UTF8.GetBytes("<html><body><p>Sales: </p></body></html>")})
        lGroup.Elements.Add(New ExpressionReportElementStructure With {.Code = "Inner", .Name = "Inner"})
        lReport.ElementGroups.Add(lGroup)
        lReport.Parameters.Add(New ParameterStructure With {.Name = "Year"})
        lReport.Modules.Add(New LocalModuleStructure With {.Name = "Helpers"})

        Me.Server.Answer("GetConnections", Function(pBody) New InteropStructureCollection(Of ConnectionStructure))
        Dim lDatasources As New InteropStructureCollection(Of DatasourceStructure)
        lDatasources.Add(New QlikViewLocalDocumentDatasourceStructure With {.Name = "Legacy document"})
        lDatasources.Add(New QlikSenseDesktopAppDatasourceStructure With {.Name = "Sales app"})
        Me.Server.Answer("GetDatasources", Function(pBody) lDatasources)
        Me.Server.Answer("GetDatasourceCaches", Function(pBody) New InteropStructureCollection(Of DatasourceCacheStructure))
        Me.Server.Answer("GetGlobalModules", Function(pBody) New InteropStructureCollection(Of GlobalModuleStructure))
        Me.Server.Answer("GetGlobalStyles", Function(pBody) New InteropStructureCollection(Of GlobalStyleStructure))
        Me.Server.Answer("GetGlobalVariables", Function(pBody) New InteropStructureCollection(Of GlobalVariableStructure))
        Me.Server.Answer("GetValueTables", Function(pBody) New InteropStructureCollection(Of ValueTableStructure))

        Me.Open(lReport)
    End Sub

    ''' <summary>
    ''' Opens the report from the service as the designer's start does, in a new content tree beside
    ''' a new editor host.
    ''' </summary>
    Private Sub Open(ByVal pReport As ReportStructure)
        Me.Server.Answer("GetReport", Function(pBody) pReport)
        RuntimeContext.ReportId = pReport.Id
        RuntimeContext.ServerConnector = New ServerConnector(Me.Server.Url, "service token")
        DataContext.Initialize()

        Me.Explorer = New ContentExplorer() With {.Bounds = New Rectangle(0, 0, 350, 650)}
        Me.Editors = New ContentEditorHost() With {.Bounds = New Rectangle(350, 0, 600, 650)}
        Me.Host.Controls.Add(Me.Explorer)
        Me.Host.Controls.Add(Me.Editors)
        Me.Explorer.BringToFront()
        Me.Editors.BringToFront()
        Me.Explorer.Initialize(Me.Editors)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Host.Dispose()
        Me.Server.Dispose()
    End Sub

    Private ReadOnly Property Tree As TreeView
        Get
            Return Me.Explorer.MainTab_ReportTpg_ContentTvw
        End Get
    End Property

    Private Function Element(ByVal pCode As String) As ReportElementStructure
        Return DataContext.TemplateBasedReport.Elements.Concat(DataContext.TemplateBasedReport.ElementGroups.SelectMany(Function(q) q.Elements)).Single(Function(q) q.Code = pCode)
    End Function

    Private Function NodeOf(ByVal pTag As Object) As TreeNode
        Return Me.Tree.GetNodeByTag(pTag)
    End Function

    ''' <summary>
    ''' Raises one of the tree's events to whatever the explorer joined to it.
    ''' </summary>
    Private Function RaiseTreeEvent(ByVal pEvent As String, ParamArray pArguments() As Object) As Object()
        Dim lHandlers As [Delegate] = CType(GetType(TreeView).GetField(pEvent & "Event", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Me.Tree), [Delegate])

        Assert.NotNull(lHandlers)
        lHandlers.DynamicInvoke(pArguments)
        Return pArguments
    End Function

    ''' <summary>
    ''' Drags the node with the pointer onto a point of the target control, the form shown and the
    ''' node scrolled into the middle of the tree.
    ''' </summary>
    Private Sub DragNode(ByVal pNode As TreeNode, ByVal pTarget As System.Windows.Forms.Control, ByVal pTargetPoint As Func(Of Point))
        Me.Host.Show()
        Me.Tree.ExpandToNode(pNode)
        Me.Tree.ContentCvs.Refresh()
        Me.Tree.ContentCvs.Focus()
        Me.Tree.AutoScrollPosition = New Point(0, pNode.CachedSelectionRectangle.Y - Me.Tree.ClientSize.Height \ 2)
        System.Windows.Forms.Application.DoEvents()
        PointerDrag.Drag(Me.Tree.ContentCvs, Me.PointOf(pNode), pTarget, pTargetPoint())
    End Sub

    Private Function PointOf(ByVal pNode As TreeNode) As Point
        Return New Point(pNode.CachedSelectionRectangle.X + 5, pNode.CachedSelectionRectangle.Y + pNode.CachedSelectionRectangle.Height \ 2)
    End Function

    Private Function AllowsDrag(ByVal pNode As TreeNode) As Boolean
        Return CBool(Me.RaiseTreeEvent("NodeAllowDrag", pNode, False)(1))
    End Function

    Private Function AllowsDrop(ByVal pDragged As TreeNode, ByVal pTarget As TreeNode) As Boolean
        Return CBool(Me.RaiseTreeEvent("NodeAllowDrop", pDragged, pTarget, False)(2))
    End Function

    <Fact>
    Public Sub OpeningTheReport_ShowsItsParametersModulesTemplatesAndElementsInTheTree()
        Assert.Equal("service token", Me.Server.ServiceTokens.First())
        Assert.NotNull(Me.NodeOf(DataContext.Report.Parameters.Single()))
        Assert.NotNull(Me.NodeOf(DataContext.Report.Modules.Single()))
        Assert.Same(Me.Explorer.ReportTreeViewElementsFolderNode, Me.Tree.GetParentNode(Me.NodeOf(Me.Element("Total"))))
        Assert.Same(DataContext.TemplateBasedReport.ElementGroups.Single(), Me.Tree.GetParentNode(Me.NodeOf(Me.Element("Inner"))).Tag)
    End Sub

    <Fact>
    Public Sub ContentTree_LetsOnlyElementsBeDragged()
        Assert.True(Me.AllowsDrag(Me.NodeOf(Me.Element("Total"))))
        Assert.False(Me.AllowsDrag(Me.NodeOf(DataContext.TemplateBasedReport.ElementGroups.Single())))
        Assert.False(Me.AllowsDrag(Me.NodeOf(DataContext.Report.Parameters.Single())))
        Assert.False(Me.AllowsDrag(Me.Explorer.ReportTreeViewElementsFolderNode))
    End Sub

    <Fact>
    Public Sub ContentTree_TakesAnElementOnlyOnAnotherGroupOrTheElementsFolder()
        Dim lTotal As TreeNode = Me.NodeOf(Me.Element("Total"))
        Dim lInner As TreeNode = Me.NodeOf(Me.Element("Inner"))
        Dim lGroup As TreeNode = Me.NodeOf(DataContext.TemplateBasedReport.ElementGroups.Single())
        Dim lFolder As TreeNode = Me.Explorer.ReportTreeViewElementsFolderNode

        Assert.True(Me.AllowsDrop(lTotal, lGroup))
        Assert.True(Me.AllowsDrop(lInner, lFolder))
        Assert.False(Me.AllowsDrop(lTotal, lTotal))
        Assert.False(Me.AllowsDrop(lTotal, lFolder))
        Assert.False(Me.AllowsDrop(lInner, lGroup))
        Assert.False(Me.AllowsDrop(lInner, lTotal))
        Assert.False(Me.AllowsDrop(lTotal, Me.Explorer.ReportTreeViewParametersFolderNode))
    End Sub

    <Fact>
    Public Sub DroppingAnElementOnAGroup_MovesItThereAndSavingSendsTheMove()
        Dim lGroup As ReportElementGroupStructure = DataContext.TemplateBasedReport.ElementGroups.Single()
        Dim lVersion As Guid = Guid.NewGuid()
        Me.Server.Answer("Persist", Function(pBody) New GuidStructure With {.Value = lVersion})

        Me.DragNode(Me.NodeOf(Me.Element("Total")), Me.Tree.ContentCvs, Function() Me.PointOf(Me.NodeOf(lGroup)))

        Assert.DoesNotContain(Me.Element("Total"), DataContext.TemplateBasedReport.Elements)
        Assert.Contains(Me.Element("Total"), lGroup.Elements)
        Assert.Same(lGroup, Me.Tree.GetParentNode(Me.NodeOf(Me.Element("Total"))).Tag)

        RuntimeContext.ServerConnector.Persist(DataContext.Report)

        Dim lSaved As HtmlReportStructure = InteropContext.DeserializeStructure(Of HtmlReportStructure)(Me.Server.PostedBodies("Persist"))
        Assert.Equal({"Logo"}, lSaved.Elements.Select(Function(q) q.Code))
        Assert.Equal({"Inner", "Total"}, lSaved.ElementGroups.Single().Elements.Select(Function(q) q.Code).OrderBy(Function(q) q))
        Assert.Equal(lVersion, DataContext.Report.Version)
    End Sub

    <Fact>
    Public Sub DraggingElementsIntoTheHtmlBodyEditor_InsertsTheirPlaceholderTextAndImageHtmlAtTheCaret()
        Me.RaiseTreeEvent("NodeDoubleClicked", Me.NodeOf(DataContext.TemplateBasedReport.Templates.Single()))
        Dim lEditor As HtmlTemplateContentEditor = Me.Editors.EditorsTab.SelectedTab.Controls.OfType(Of HtmlTemplateContentEditor)().Single()
        Dim lBody As System.Windows.Forms.TextBox = CType(lEditor.HtmlEdt.Controls(0).Controls(1), System.Windows.Forms.TextBox)
        lBody.SelectionStart = lBody.Text.IndexOf("</p>")

        Me.DragNode(Me.NodeOf(Me.Element("Total")), lBody, Function() New Point(20, 20))
        Assert.Contains("<p>Sales: %%Total%%</p>", lEditor.HtmlEdt.DocumentHTML)

        Me.DragNode(Me.NodeOf(Me.Element("Logo")), lBody, Function() New Point(20, 20))
        Assert.Matches("<p>Sales: %%Total%%<img src='file:///[^']+\.png' /></p>", lEditor.HtmlEdt.DocumentHTML)
    End Sub

    <Fact>
    Public Sub FocusingAnElementOfACollapsedGroupInACollapsedFolder_ExpandsBothAndSelectsIt()
        Dim lInner As TreeNode = Me.NodeOf(Me.Element("Inner"))
        Me.Tree.GetParentNode(lInner).Expanded = False
        Me.Explorer.ReportTreeViewElementsFolderNode.Expanded = False

        Me.Explorer.FocusReportTreeViewNode(Me.Element("Inner"))

        Assert.Contains(lInner, Me.Tree.GetAllVisibleNodes())
        Assert.Same(lInner, Me.Tree.SelectedNode)
    End Sub

    <Fact>
    Public Sub NewExpressionElement_IsSelectedWithItsPropertyGrid()
        Me.Explorer.MainTab_ReportTpg_ElementsCmn_NewExpressionElementItm.PerformClick()

        Dim lNew As ReportElementStructure = DataContext.TemplateBasedReport.Elements.Last()
        Assert.IsType(Of ExpressionReportElementStructure)(lNew)
        Assert.Same(lNew, Me.Tree.SelectedNode.Tag)
    End Sub

    <Fact>
    Public Sub DoubleClickingAnXmlReportsTemplate_OpensItInTheXmlEditorWhichTakesADraggedElementAtTheCaret()
        Dim lReport As New XmlReportStructure With {.Name = "Export"}
        lReport.Elements.Add(New ExpressionReportElementStructure With {.Code = "Total", .Name = "Total"})
        lReport.Templates.Add(New ReportTemplateStructure With {.Name = "Export", .Content = Encoding.UTF8.GetBytes("<Sales><Sum></Sum></Sales>")})
        Me.Open(lReport)

        Me.RaiseTreeEvent("NodeDoubleClicked", Me.NodeOf(DataContext.TemplateBasedReport.Templates.Single()))

        Dim lEditor As XmlTemplateContentEditor = Me.Editors.EditorsTab.SelectedTab.Controls.OfType(Of XmlTemplateContentEditor)().Single()
        Assert.Equal("<Sales><Sum></Sum></Sales>", lEditor.XmlEdt.Content)

        lEditor.XmlEdt.CodeRtb.SelectionStart = "<Sales><Sum>".Length
        Me.DragNode(Me.NodeOf(Me.Element("Total")), lEditor.XmlEdt.CodeRtb, Function() New Point(20, 20))
        Assert.Equal("<Sales><Sum>%%Total%%</Sum></Sales>", lEditor.XmlEdt.Content)
    End Sub

    <Fact>
    Public Sub ExclusionBehaviourOfAnXmlAndAnExcelExpressionElementAndAnHtmlHyperlinkElement_IsSavedAndShownAgainAfterReopening()
        Me.ChooseExclusionSaveAndReopen(Of XmlReportStructure)(New ExpressionReportElementStructure, Function(pExplorer) pExplorer.MainTab_ReportTpg_ExpressionReportElementPropertyGrd.ExclusionSettingsCtg_XmlReportVisualizationReportElementExclusionSettingsFld.ExclusionBehaviorFld, Nothing, XmlReportVisualizationReportElementExclusionBehavior.ExcludeParentXmlElement)
        Me.ChooseExclusionSaveAndReopen(Of MicrosoftExcelReportStructure)(New ExpressionReportElementStructure, Function(pExplorer) pExplorer.MainTab_ReportTpg_ExpressionReportElementPropertyGrd.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.ExclusionBehaviorFld, Function(pExplorer) pExplorer.MainTab_ReportTpg_ExpressionReportElementPropertyGrd.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.ReplacementTextFld, MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeChart)
        Me.ChooseExclusionSaveAndReopen(Of HtmlReportStructure)(New HyperlinkReportElementStructure, Function(pExplorer) pExplorer.MainTab_ReportTpg_HyperlinkReportElementPropertyGrd.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.ExclusionBehaviorFld, Function(pExplorer) pExplorer.MainTab_ReportTpg_HyperlinkReportElementPropertyGrd.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.ReplacementTextFld, HtmlReportVisualizationReportElementExclusionBehavior.ExcludeElement)
    End Sub

    ''' <summary>
    ''' Chooses the behaviour (and a replacement text, where given) in the property grid of a new
    ''' report's element, saves the report to the service as the designer's Save does, opens what
    ''' the service got and finds both shown again, twice: the second save makes no edit.
    ''' </summary>
    Private Sub ChooseExclusionSaveAndReopen(Of T As {TemplateBasedReportStructure, New})(ByVal pElement As ReportElementStructure, ByVal pBehavior As Func(Of ContentExplorer, DropDownPropertyGridEditor), ByVal pText As Func(Of ContentExplorer, ExpressionPropertyGridEditor), ByVal pChoice As Object)
        Dim lReport As New T With {.Name = "Export"}
        pElement.Code = "Total"
        pElement.Name = "Total"
        lReport.Elements.Add(pElement)
        Me.Server.Answer("Persist", Function(pBody) New GuidStructure With {.Value = Guid.NewGuid()})
        For Each lRound As Integer In {1, 2, 3}
            Me.Open(lReport)
            Me.Tree.SelectedNode = Me.NodeOf(Me.Element("Total"))
            Dim lBehaviors As System.Windows.Forms.ComboBox = pBehavior(Me.Explorer).DropDownFld
            If lRound = 1 Then
                lBehaviors.SelectedItem = lBehaviors.Items.Cast(Of DropDownItem)().Single(Function(q) q.Tag.Equals(pChoice))
                If pText IsNot Nothing Then pText(Me.Explorer).TextFld.Text = """Excluded"""
            Else
                Assert.Equal(pChoice, CType(lBehaviors.SelectedItem, DropDownItem).Tag)
                If pText IsNot Nothing Then Assert.Equal("""Excluded""", pText(Me.Explorer).TextFld.Text)
            End If
            Assert.True(Me.Explorer.SaveReport())
            RuntimeContext.ServerConnector.Persist(DataContext.Report)
            lReport = InteropContext.DeserializeStructure(Of T)(Me.Server.PostedBodies("Persist"))
        Next lRound
    End Sub

    <Fact>
    Public Sub ContextMenus_AddAndDeleteParametersAndDeleteModules()
        Me.Explorer.MainTab_ReportTpg_ParametersCmn_NewParameterItm.PerformClick()

        Dim lNew As ParameterStructure = DataContext.Report.Parameters.Last()
        Assert.Equal(2, DataContext.Report.Parameters.Count)
        Assert.Same(lNew, Me.Tree.SelectedNode.Tag)

        Me.Explorer.MainTab_ReportTpg_ParameterCmn.Tag = lNew
        Me.Explorer.MainTab_ReportTpg_ParameterCmn_DeleteParameterItm.PerformClick()
        Assert.DoesNotContain(lNew, DataContext.Report.Parameters)
        Assert.Null(Me.NodeOf(lNew))

        Me.Explorer.MainTab_ReportTpg_ModuleCmn.Tag = DataContext.Report.Modules.Single()
        Me.Explorer.MainTab_ReportTpg_ModuleCmn_DeleteModuleItm.PerformClick()
        Assert.Empty(DataContext.Report.Modules)
        Assert.Same(Me.Explorer.ReportTreeViewModulesFolderNode, Me.Tree.SelectedNode)
    End Sub

    <Fact>
    Public Sub DoubleClickingAModule_OpensItsCodeEditorWhichSavesIntoTheReport()
        Dim lModule As LocalModuleStructure = DataContext.Report.Modules.Single()

        Me.RaiseTreeEvent("NodeDoubleClicked", Me.NodeOf(lModule))

        Dim lEditor As LocalModuleContentEditor = Me.Editors.EditorsTab.SelectedTab.Controls.OfType(Of LocalModuleContentEditor)().Single()
        lEditor.CodeEdt.Content = "Public Const Answer As Integer = 42"
        Assert.True(Me.Editors.Save())
        Assert.Equal("Public Const Answer As Integer = 42", lModule.Code)
    End Sub

    <Fact>
    Public Sub ActionForms_OfferTheDatasourcesTheActionCanWorkOn()
        Using lThemeForm As New ActivateDatasourceThemeActionForm(), lBookmarkForm As New ActivateDatasourceBookmarkActionForm()
            Assert.Equal({"Sales app"}, lThemeForm.DatasourceFld.ValueFld.Items.Cast(Of DropDownItem)().Select(Function(q) q.Caption))
            Assert.Equal({"Legacy document", "Sales app"}, lBookmarkForm.DatasourceFld.ValueFld.Items.Cast(Of DropDownItem)().Select(Function(q) q.Caption))
        End Using
    End Sub

    <Fact>
    Public Sub DatasourceObjectEditor_ShowsAnObjectOfADatasourceThatIsNotLoadedAsBlank()
        Using lEditor As New DatasourceObjectPropertyGridEditor()
            lEditor.Value = New DatasourceObjectReferenceStructure With {.DatasourceId = Guid.NewGuid(), .ObjectId = "CH01"}
            Assert.Equal(String.Empty, lEditor.TextFld.Text)
        End Using
    End Sub

    <Fact>
    Public Sub FieldValueBrowser_ListsNumbersInNumericOrder()
        Dim lValues As New InteropStructureCollection(Of InteropStructure)
        For Each lNumber In {10.0R, 9.5R, -5.0R, 3.0R}
            lValues.Add(New DoubleStructure(lNumber))
        Next

        Using lForm As New BrowseDatasourceFieldValueForm(lValues)
            Assert.Equal(New Object() {-5.0R, 3.0R, 9.5R, 10.0R}, lForm.ItemsLvw.Items.Cast(Of System.Windows.Forms.ListViewItem)().Select(Function(q) q.Tag))
        End Using
    End Sub

    <Fact>
    Public Sub DatasourceBrowser_ShowsAnObjectThatSitsInNoContainerInTheObjectsFolder()
        Dim lCache As New DatasourceCacheStructure With {.Datasource = DataContext.Datasources.Last()}
        lCache.Objects.Add(New DatasourceObjectStructure With {.ObjectId = "CH01", .Name = "Revenue", .ContainerType = DatasourceObjectStructure.DatasourceObjectContainerType.None, .Type = New QlikSenseDatasourceObjectTypeStructure With {.Name = "Chart"}})
        Dim lCaches As New InteropStructureCollection(Of DatasourceCacheStructure)
        lCaches.Add(lCache)
        Me.Server.Answer("GetDatasourceCaches", Function(pBody) lCaches)

        Me.Open(DataContext.Report)

        Assert.Contains(Me.Explorer.MainTab_DatasourceBrowserTpg_ContentTvw.GetAllNodes(), Function(q) q.Text.StartsWith("Revenue (Chart: CH01)"))
    End Sub

    <Fact>
    Public Sub ServerNotification_ComesBackAsServerNotificationException()
        Me.Server.Answer("Persist", Function(pBody) New LocalizedNotificationStructure With {.Type = NotificationType.Warning, .Title = "Locked", .Message = "The report is locked."})

        Dim lException = Assert.Throws(Of ServerNotificationException)(Sub() RuntimeContext.ServerConnector.Persist(DataContext.Report))

        Assert.Equal("Locked", lException.Notification.Title)
    End Sub

End Class
