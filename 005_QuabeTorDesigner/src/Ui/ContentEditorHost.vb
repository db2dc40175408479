' Hosts a tabbed set of content editors, one tab per opened content object, with a placeholder
' label shown in the same area when no tab is open. OpenContentEditor reuses the tab of an object
' that is already open, matching it by reference; otherwise it picks an editor class and tab icon
' from the content's kind, adds a page, wires the editor's shutdown request and hands it the
' content. The private ContentEditorItems list ties each editor to its content and page, and Save,
' Shutdown, PerformLayouting, title updates and closing all walk that list. The image keys set on
' pages refer to images that PerformLayouting loads into ImagesIlt. Closing removes the page,
' drops the list entry, shuts the editor down and disposes the page.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows.Forms
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Io
Imports QuabeTor.Designer.Runtime

Namespace Ui
Friend Partial Class ContentEditorHost
    Inherits BaseControl

    ' #################################################################################   
    ' Declarations
    ' #################################################################################   
    Private Class ContentEditorItem
        ''' <summary>
        ''' Bundles an editor with the content object it edits and the tab page that hosts it; the
        ''' three values are fixed at construction and exposed read-only.
        ''' </summary>
        Friend Sub New(ByVal pEditor As ContentEditor,
                       ByVal pContent As Object,
                       ByVal pPage As TabPage)

            Me._Editor = pEditor
            Me._Content = pContent
            Me._Page = pPage
        End Sub

        ' #################################################################################   
        ' Properties
        ' #################################################################################   
        Friend ReadOnly Property Editor As ContentEditor
            Get
                Return Me._Editor
            End Get
        End Property
        Private _Editor As ContentEditor = Nothing

        Friend ReadOnly Property Content As Object
            Get
                Return Me._Content
            End Get
        End Property
        Private _Content As Object = Nothing

        Friend ReadOnly Property Page As TabPage
            Get
                Return Me._Page
            End Get
        End Property
        Private _Page As TabPage = Nothing
    End Class

    ' #################################################################################   
    ' Properties
    ' #################################################################################   
    Private ReadOnly Property ContentEditorItems As List(Of ContentEditorItem)
        Get
            Return Me._ContentEditorItems
        End Get
    End Property
    ''' <summary>
    ''' Entries follow opening order, and an entry is added only after the editor's SetContent has
    ''' run.
    ''' </summary>
    Private ReadOnly _ContentEditorItems As New List(Of ContentEditorItem)

    ' #################################################################################   
    ' Methods
    ' #################################################################################   
    Friend Sub Initialize()
        ' Starts with only the placeholder visible; the tab control is shown when the first editor
        ' is opened.
        Me.PlaceholderLbl.Text = RuntimeContext.Localize("[@Designer.Ui.ContentEditorHost.EditorPlaceholder@]")
        Me.PlaceholderLbl.Visible = True
        Me.EditorsTab.Visible = False
    End Sub

    Friend Sub PerformLayouting()
        ' Images are cleared and re-added on every call, including each tab selection change, so
        ' the icon size always follows the current DPI scaling.
        With Me.ImagesIlt
            .Images.Clear()
            .ImageSize = New Drawing.Size(Me.DpiContext.Scale(16), Me.DpiContext.Scale(16))
            .Images.Add("Image.HtmlPage.016", Global.QuabeTor.Designer.My.Resources.Resources.Image_HtmlPage_016)
            .Images.Add("Image.MicrosoftExcel.016", Global.QuabeTor.Designer.My.Resources.Resources.Image_MicrosoftExcel_016)
            .Images.Add("Image.MicrosoftExcelWithMacros.016", Global.QuabeTor.Designer.My.Resources.Resources.Image_MicrosoftExcelWithMacros_016)
            .Images.Add("Image.MicrosoftPowerPoint.016", Global.QuabeTor.Designer.My.Resources.Resources.Image_MicrosoftPowerPoint_016)
            .Images.Add("Image.MicrosoftWord.016", Global.QuabeTor.Designer.My.Resources.Resources.Image_MicrosoftWord_016)
            .Images.Add("Image.VbNet.016", Global.QuabeTor.Designer.My.Resources.Resources.Image_VbNet_016)
            .Images.Add("Image.Csv.016", Global.QuabeTor.Designer.My.Resources.Resources.Image_Csv_016)
            .Images.Add("Image.Xml.016", Global.QuabeTor.Designer.My.Resources.Resources.Image_Xml_016)
        End With

        With Me.ContainerPnl
            .Top = Me.DpiContext.Scale(1)
            .Left = Me.DpiContext.Scale(1)
            ' Subtracting twice the offset leaves an equal margin on each side; for example, if
            ' Scale(1) gives 1 and the client is 400 by 300, the panel becomes 398 by 298 at
            ' position (1, 1).
            .Width = Me.ClientRectangle.Width - (2 * .Left)
            .Height = Me.ClientRectangle.Height - (2 * .Top)
        End With

        With Me.TitleLbl
            .Top = 0
            .Left = 0
            .Width = Me.ContainerPnl.Width - (2 * .Left)
            .Height = Me.DpiContext.Scale(25)
            .Font = FontManager.GetNormalUiFont(9.75, FontStyle.Bold)
            .ForeColor = UiSupporter.ThemeAreaTextColor
            .BackColor = UiSupporter.ThemeAreaBackgroundColor
        End With

        With Me.EditorsTab
            .Left = 0
            ' The tab control and the placeholder share the same rectangle below the title, and
            ' the Visible flags set in Open and Close decide which one shows.
            .Top = Me.TitleLbl.Bottom
            .Width = Me.ClientRectangle.Width
            .Height = Me.ClientRectangle.Height - .Top
            .Font = Me.DpiContext.Scale(FontManager.GetNormalUiFont(9, FontStyle.Regular))
            .ItemSize = New Drawing.Size(Me.DpiContext.Scale(70), Me.DpiContext.Scale(25))
            .ImageList = Me.ImagesIlt
        End With

        ' Layouting is forwarded to every open editor, not only the one on the selected tab.
        For Each lContentEditorItem As ContentEditorItem In Me.ContentEditorItems
            lContentEditorItem.Editor.PerformLayouting()
        Next lContentEditorItem

        With Me.PlaceholderLbl
            .Left = 0
            .Top = Me.TitleLbl.Bottom
            .Width = Me.ClientRectangle.Width
            .Height = Me.ClientRectangle.Height - .Top
        End With
    End Sub

    ''' <summary>
    ''' Stops at the first editor whose SaveContent returns False, so editors later in the list are
    ''' not saved, while those before it stay saved. With no open editors the result is True.
    ''' </summary>
    Friend Function Save() As Boolean
        For Each lContentEditorItem As ContentEditorItem In Me.ContentEditorItems
            If Not lContentEditorItem.Editor.SaveContent() Then
                Return False
            End If
        Next lContentEditorItem

        Return True
    End Function

    ''' <summary>
    ''' Only the list is cleared here; tab pages and the RequiresShutdown handlers are left as they
    ''' are.
    ''' </summary>
    Friend Sub Shutdown()
        For Each lContentEditorItem As ContentEditorItem In Me.ContentEditorItems
            lContentEditorItem.Editor.Shutdown()
        Next lContentEditorItem

        Me.ContentEditorItems.Clear()
    End Sub

    ''' <summary>
    ''' Matching uses reference identity (Is), so two distinct objects with equal values get
    ''' separate tabs.
    ''' </summary>
    Private Function GetItemByContent(ByVal pContent As Object) As ContentEditorItem
        For Each lContentEditorItem As ContentEditorItem In Me.ContentEditorItems
            If lContentEditorItem.Content Is pContent Then
                Return lContentEditorItem
            End If
        Next lContentEditorItem

        Return Nothing
    End Function

    ''' <summary>
    ''' Collects the current content of open local module editors only and skips every other editor
    ''' kind; returns an empty list when none is open.
    ''' </summary>
    Friend Function GetOpenLocalModules() As IEnumerable(Of LocalModuleStructure)
        Dim lModules As New List(Of LocalModuleStructure)()

        For Each lItem As ContentEditorItem In Me.ContentEditorItems
            If TypeOf lItem.Editor Is LocalModuleContentEditor Then
                Dim lEditor As LocalModuleContentEditor = DirectCast(lItem.Editor, LocalModuleContentEditor)

                lModules.Add(lEditor.GetContent())
            End If
        Next lItem

        Return lModules
    End Function

    Friend Sub OpenContentEditor(ByVal pContent As Object)
        Dim lItem As ContentEditorItem = Nothing
        Dim lContentEditor As ContentEditor = Nothing
        Dim lPage As TabPage = Nothing
        Dim lTitle As String = String.Empty
        Dim lImageKey As String = String.Empty

        ' An object that is already open only has its tab selected; no second editor is created.
        lItem = Me.GetItemByContent(pContent)
        If Not lItem Is Nothing Then
            Me.EditorsTab.SelectedTab = lItem.Page
            Return
        End If

        ' These are switched before it is known whether the content kind is supported; the early
        ' return below restores the placeholder when nothing is opened.
        Me.PlaceholderLbl.Visible = False
        Me.EditorsTab.Visible = True

        ' The module and report template checks are separate Ifs, so an object matching both would
        ' end up with the report editor and title.
        If TypeOf pContent Is IModule Then
            Using DataContext.CreateLock()
                lImageKey = "Image.VbNet.016"
                lContentEditor = New LocalModuleContentEditor()
                lTitle = DirectCast(pContent, IModule).Name
            End Using
        End If

        If TypeOf pContent Is ReportTemplateStructure Then
            Using DataContext.CreateLock()
                ' The editor class depends on the runtime type of DataContext.TemplateBasedReport
                ' rather than on pContent. The comparison is exact type equality, so a subclass of
                ' one of these report types matches none of the branches.
                Dim lDetailedType As System.Type = DataContext.TemplateBasedReport.GetType()
                Dim lTemplateReport As ReportTemplateStructure = DirectCast(pContent, ReportTemplateStructure)

                If lDetailedType = GetType(MicrosoftExcelReportStructure) Then
                    Dim lFileType As FileType = IoSupporter.GetMicrosoftExcelWorkbookFileType(lTemplateReport)

                    ' For any other workbook file type lImageKey stays empty, and the page gets no
                    ' icon.
                    Select Case lFileType
                        Case FileType.MicrosoftExcelWorkbook : lImageKey = "Image.MicrosoftExcel.016"
                        Case FileType.MicrosoftExcelMacroEnabledWorkbook : lImageKey = "Image.MicrosoftExcelWithMacros.016"
                    End Select

                    lContentEditor = New MicrosoftOfficeTemplateContentEditor()
                ElseIf lDetailedType = GetType(MicrosoftPowerPointReportStructure) Then
                    lImageKey = "Image.MicrosoftPowerPoint.016"
                    lContentEditor = New MicrosoftOfficeTemplateContentEditor()
                ElseIf lDetailedType = GetType(MicrosoftWordReportStructure) Then
                    lImageKey = "Image.MicrosoftWord.016"
                    lContentEditor = New MicrosoftOfficeTemplateContentEditor()
                ElseIf lDetailedType = GetType(HtmlReportStructure) Then
                    lImageKey = "Image.HtmlPage.016"
                    lContentEditor = New HtmlTemplateContentEditor()
                ElseIf lDetailedType = GetType(CsvReportStructure) Then
                    lImageKey = "Image.Csv.016"
                    lContentEditor = New CsvTemplateContentEditor()
                ElseIf lDetailedType = GetType(XmlReportStructure) Then
                    lImageKey = "Image.Xml.016"
                    lContentEditor = New XmlTemplateContentEditor()
                End If
            End Using

            lTitle = DirectCast(pContent, ReportTemplateStructure).Name
        End If

        ' Reached for unsupported content or an unmatched report type: no tab is added, and the
        ' placeholder reappears only if no tabs exist at all.
        If lContentEditor Is Nothing Then
            Me.PlaceholderLbl.Visible = (Me.EditorsTab.TabPages.Count = 0)
            Return
        End If

        lPage = New TabPage()
        Me.EditorsTab.TabPages.Add(lPage)

        With lPage
            .Text = lTitle
            .ImageKey = lImageKey

            .Controls.Add(lContentEditor)
            lContentEditor.Dock = DockStyle.Fill
        End With

        ' Runs after the editor is docked into the page, so it lays out against the page it now
        ' fills.
        lContentEditor.PerformLayouting()

        ' Lets the editor ask the host to close it; the request goes through CloseContentEditor,
        ' which also removes this handler.
        AddHandler lContentEditor.RequiresShutdown, AddressOf Me.ContentEditor_RequiresShutdown

        lContentEditor.Initialize()

        ' Selecting the page fires SelectedIndexChanged and thus PerformLayouting for the listed
        ' editors; the new editor is not in the list yet at that point.
        Me.EditorsTab.SelectedTab = lPage

        Dim lInitializationSuccessful As Boolean = lContentEditor.SetContent(pContent)

        ' The item is added even when SetContent failed, so that CloseContentEditor can find it
        ' and tear the page and editor down.
        Me.ContentEditorItems.Add(New ContentEditorItem(lContentEditor, pContent, lPage))

        If Not lInitializationSuccessful Then
            Me.CloseContentEditor(pContent)
        End If
    End Sub

    Friend Sub CloseContentEditor(ByVal pContent As Object)
        Dim lItem As ContentEditorItem = Nothing

        lItem = Me.GetItemByContent(pContent)
        If Not lItem Is Nothing Then
            ' The placeholder is shown once the last page is gone; EditorsTab's own visibility is
            ' left unchanged here.
            Me.EditorsTab.TabPages.Remove(lItem.Page)

            If Me.EditorsTab.TabPages.Count = 0 Then
                Me.PlaceholderLbl.Visible = True
            End If

            ' The entry leaves the list before Shutdown, so if Shutdown raises RequiresShutdown
            ' again, the nested CloseContentEditor finds no item and does nothing.
            Me.ContentEditorItems.Remove(lItem)

            lItem.Editor.Shutdown()
            RemoveHandler lItem.Editor.RequiresShutdown, AddressOf Me.ContentEditor_RequiresShutdown
            ' Disposing the page also disposes its child controls, which include the editor added
            ' in OpenContentEditor.
            lItem.Page.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Retitles every entry holding this exact reference; since OpenContentEditor reuses tabs, this
    ''' is normally at most one page.
    ''' </summary>
    Friend Sub UpdateContentEditorTitle(ByVal pContent As Object, ByVal pTitle As String)
        Using DataContext.CreateLock()
            For Each lContentEditorItem As ContentEditorItem In Me.ContentEditorItems
                If lContentEditorItem.Content Is pContent Then
                    lContentEditorItem.Page.Text = pTitle
                End If
            Next lContentEditorItem
        End Using
    End Sub

    ' #################################################################################   
    ' Handlers
    ' #################################################################################   
    Private Sub EditorsTab_SelectedIndexChanged(sender As Object, e As EventArgs) Handles EditorsTab.SelectedIndexChanged
        ' Each tab switch re-runs the full host layout, including rebuilding the image list and
        ' relayouting all open editors.
        Me.PerformLayouting()
    End Sub
    Private Sub ContentEditor_RequiresShutdown(ByVal pEditor As ContentEditor, ByVal pContent As Object)
        ' The tab is looked up by content, so only the content argument decides which editor is
        ' closed.
        Me.CloseContentEditor(pContent)
    End Sub

End Class
End Namespace
