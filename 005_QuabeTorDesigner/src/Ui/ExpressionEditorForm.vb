' Dialog for editing an expression's source text in a code editor, with a context menu that
' inserts ready-made references to variables, datasource values, report and expression parameters,
' repeated values and style constants. The constructor records which kind of expression is being
' edited. Initialize uses that kind to fill the dynamic submenus from DataContext and to show or
' hide each menu entry, then hides any separator that would have nothing shown on one side. Each
' menu click builds a bracketed reference string, often after a browse dialog, and passes it to
' InsertCode. The Expression property moves code between the editor and an ExpressionStructure,
' and OK writes the edited text back into a structure the caller supplied.
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
''' <summary>
''' The expression kind can only be given through the constructor and is read once by Initialize, so
''' the menu contents are fixed for the life of the form.
''' </summary>
Friend Class ExpressionEditorForm
    Inherits BaseForm

    ''' <summary>
    ''' Stays Nothing until a caller either assigns Expression or reads it. OkayBtn_Click only
    ''' writes the text back when this field is set.
    ''' </summary>
    Private m_Expression As ExpressionStructure = Nothing
    ''' <summary>
    ''' The editor control's Content is the only copy of the text. No string is cached here, so
    ''' every read sees what the user has typed so far.
    ''' </summary>
    Private Property ExpressionCode As String
        Get
            Return Me.EditorEdt.Content
        End Get
        Set(ByVal value As String)
            Me.EditorEdt.Content = value
        End Set
    End Property

    ''' <summary>
    ''' The getter creates the structure on first read from the editor text, so a caller that never
    ''' assigned one can still read the result after OK.
    ''' </summary>
    Friend Property Expression As ExpressionStructure
        Get
            If m_Expression Is Nothing Then
                m_Expression = New ExpressionStructure(Me.ExpressionCode)
            Else
                ' Every read copies the current editor text into the held structure. This happens
                ' whatever DialogResult was, so a read after Cancel also overwrites its Code.
                m_Expression.Code = Me.ExpressionCode
            End If
            Return m_Expression
        End Get
        Set(ByVal value As ExpressionStructure)
            m_Expression = value
            ' Nothing is accepted and loads an empty editor. m_Expression stays Nothing in that
            ' case, so a later read builds a new structure.
            Me.ExpressionCode = If(value Is Nothing, String.Empty, value.Code)
        End Set
    End Property

    ''' <summary>
    ''' The parameterless constructor keeps DefaultDynamic. That kind is the only one that offers
    ''' repeated values, and it is one of the kinds that list report parameters.
    ''' </summary>
    Private _ExpressionType As ExpressionType = ExpressionType.DefaultDynamic
    Private ReadOnly Property ExpressionType As ExpressionType
        Get
            Return _ExpressionType
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
        Me.Initialize()
    End Sub

    Public Sub New(ByVal pExpressionType As ExpressionType)
        MyBase.New()
        ' Assigned before InitializeComponent and Initialize, because Initialize chooses the
        ' visible menu entries from this value.
        _ExpressionType = pExpressionType
        Me.InitializeComponent()
        Me.Initialize()
    End Sub

    ''' <summary>
    ''' Builds the insert menu in a fixed order. First it captions every entry and marks all of them
    ''' as wanted in Tag. Then each section hides entries that do not apply to the expression kind
    ''' and fills the datasource, report parameter, expression parameter and repeated value
    ''' submenus. Separators are resolved last, and the insert button is disabled if nothing is
    ''' left.
    ''' </summary>
    Friend Overrides Sub Initialize()
        ' Collects the bare names offered under the expression parameter entry. The Select Case
        ' blocks below add to it according to the expression kind.
        Dim lProcessedReportRepeaterNames As New List(Of String)
        ' Repeater levels gathered from the template-based report, used only for the
        ' DefaultDynamic kind.
        Dim lAllReportRepeaters As New List(Of RepeaterReportElementLevelStructure)
        Dim lHasVisibleItems As Boolean = False

        Me.Width = Me.DpiContext.Scale(800)
        Me.Height = Me.DpiContext.Scale(400)
        Me.CenterToParent()
        ' Keys in [@...@] are resolved by the language dictionary. The trailing "..." is appended
        ' outside the key on the entries that open a browse or color dialog before inserting.
        Me.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.Title@]")
        Me.InsertValueCmn_LocalVariableValueItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueCmn.LocalVariableValue@]...")
        Me.InsertValueCmn_GlobalVariableValueItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueCmn.GlobalVariableValue@]...")
        Me.InsertValueCmn_DatasourceFieldValueItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueCmn.DatasourceFieldValue@]...")
        Me.InsertValueCmn_DatasourceVariableValueItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueCmn.DatasourceVariableValue@]...")
        Me.InsertValueCmn_DatasourceObjectTitleItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueCmn.DatasourceObjectTitle@]...")
        Me.InsertValueCmn_DatasourceObjectVisitorUrlItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueCmn.DatasourceObjectVisitorUrl@]...")
        Me.InsertValueCmn_DatasourceEmbeddedReportIdItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueCmn.DatasourceEmbeddedReportId@]...")
        Me.InsertValueCmn_DatasourceExpressionResultItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueCmn.DatasourceExpressionResult@]")
        Me.InsertValueCmn_ReportParameterItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueCmn.ReportParameter@]")
        Me.InsertValueCmn_ExpressionParameterItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueCmn.ExpressionParameter@]")
        Me.InsertValueCmn_RepeatedValueItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueCmn.RepeatedValue@]")
        Me.InsertValueCmn_ColorItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueCmn.Color@]...")
        Me.InsertValueCmn_HorizontalAlignmentItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueCmn.HorizontalContentAlignment@]")
        Me.InsertValueCmn_HorizontalAlignmentItm_LeftItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.HorizontalContentAlignment.Left@]")
        Me.InsertValueCmn_HorizontalAlignmentItm_CenteredItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.HorizontalContentAlignment.Centered@]")
        Me.InsertValueCmn_HorizontalAlignmentItm_RightItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.HorizontalContentAlignment.Right@]")
        Me.InsertValueCmn_HorizontalAlignmentItm_JustifiedItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.HorizontalContentAlignment.Justified@]")
        Me.InsertValueCmn_VerticalAlignmentItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueCmn.VerticalContentAlignment@]")
        Me.InsertValueCmn_VerticalAlignmentItm_TopItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.VerticalContentAlignment.Top@]")
        Me.InsertValueCmn_VerticalAlignmentItm_MiddleItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.VerticalContentAlignment.Middle@]")
        Me.InsertValueCmn_VerticalAlignmentItm_BottomItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.VerticalContentAlignment.Bottom@]")
        Me.InsertValueCmn_LineTypeItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueCmn.LineType@]")
        Me.InsertValueCmn_LineTypeItm_NoneItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.LineType.None@]")
        Me.InsertValueCmn_LineTypeItm_SingleSolidItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.LineType.SingleSolid@]")
        Me.InsertValueCmn_LineTypeItm_SingleDashedItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.LineType.SingleDashed@]")
        Me.InsertValueCmn_LineTypeItm_SingleDottedItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.LineType.SingleDotted@]")
        Me.InsertValueCmn_LineTypeItm_DoubleSolidItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.LineType.DoubleSolid@]")
        Me.InsertValueCmn_DataTableCellTypeItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueCmn.DataTableCellType@]")
        Me.InsertValueCmn_DataTableCellTypeItm_DataTopHeaderItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.DataTopHeader@]")
        Me.InsertValueCmn_DataTableCellTypeItm_TotalsTopHeaderItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.TotalsTopHeader@]")
        Me.InsertValueCmn_DataTableCellTypeItm_SubTotalsTopHeaderItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.SubTotalsTopHeader@]")
        Me.InsertValueCmn_DataTableCellTypeItm_DataLeftHeaderItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.DataLeftHeader@]")
        Me.InsertValueCmn_DataTableCellTypeItm_TotalsLeftHeaderItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.TotalsLeftHeader@]")
        Me.InsertValueCmn_DataTableCellTypeItm_SubTotalsLeftHeaderItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.SubTotalsLeftHeader@]")
        Me.InsertValueCmn_DataTableCellTypeItm_DataItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.Data@]")
        Me.InsertValueCmn_DataTableCellTypeItm_TotalItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.Total@]")
        Me.InsertValueCmn_DataTableCellTypeItm_SubTotalItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.SubTotal@]")
        Me.InsertValueCmn_DataTableCellTypeItm_FillerItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.Filler@]")
        Me.InsertValueCmn_CultureNameItm.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueCmn.CultureName@]...")
        Me.MainTtp.SetToolTip(Me.InsertValueBtn, RuntimeContext.LanguageDictionary.Localize("[@Designer.Ui.ExpressionEditorForm.InsertValueBtn.Tooltip@]"))

        'initialization in design area
        For Each lDropdownItem In Me.InsertValueCmn.Items
            ' Tag holds whether an entry should be shown. Visible on a ToolStripItem reads back
            ' false while its menu is closed, so the separator logic and the button check below
            ' read Tag instead.
            If TypeOf lDropdownItem Is ToolStripSeparator Then
                CType(lDropdownItem, ToolStripSeparator).Tag = True
            End If
            If TypeOf lDropdownItem Is ToolStripMenuItem Then
                CType(lDropdownItem, ToolStripMenuItem).Tag = True
            End If
        Next

        'initialize filter values
        Select Case Me.ExpressionType
            ' The blocks below add names to the expression parameter list. For example,
            ' DataTableCellStyleProperty matches every data table block and ends with 11 names:
            ' Table, RowNumber, RowCount, ColumnNumber, ColumnCount, CellValue, CellType,
            ' IsCellValueNumeric, IsEvenRowNumber, IsOddRowNumber and KeepOriginal.
            ' DataTableColumnWidth gets only Table, ColumnNumber and ColumnCount.
            Case ExpressionType.DataTableCellStyleProperty, ExpressionType.CustomDataTableCellValue, ExpressionType.DataTableRowHeight, ExpressionType.DataTableColumnWidth, ExpressionType.DataTableColumnSelector, ExpressionType.DataTableCellSelectorCondition, ExpressionType.DataTablePostProcessor
                lProcessedReportRepeaterNames.Add("Table")
        End Select
        Select Case Me.ExpressionType
            Case ExpressionType.DataTableCellStyleProperty, ExpressionType.CustomDataTableCellValue, ExpressionType.DataTableCellSelectorCondition, ExpressionType.DataTableRowHeight
                lProcessedReportRepeaterNames.Add("RowNumber")
                lProcessedReportRepeaterNames.Add("RowCount")
        End Select
        Select Case Me.ExpressionType
            Case ExpressionType.DataTableCellStyleProperty, ExpressionType.CustomDataTableCellValue, ExpressionType.DataTableCellSelectorCondition, ExpressionType.DataTableColumnWidth, ExpressionType.DataTableColumnSelector
                lProcessedReportRepeaterNames.Add("ColumnNumber")
                lProcessedReportRepeaterNames.Add("ColumnCount")
        End Select
        Select Case Me.ExpressionType
            Case ExpressionType.DataTableCellStyleProperty, ExpressionType.CustomDataTableCellValue
                lProcessedReportRepeaterNames.Add("CellValue")
        End Select
        Select Case Me.ExpressionType
            Case ExpressionType.DataTableCellStyleProperty, ExpressionType.CustomDataTableCellValue
                lProcessedReportRepeaterNames.Add("CellType")
                lProcessedReportRepeaterNames.Add("IsCellValueNumeric")
                lProcessedReportRepeaterNames.Add("IsEvenRowNumber")
                lProcessedReportRepeaterNames.Add("IsOddRowNumber")
        End Select
        Select Case Me.ExpressionType
            Case ExpressionType.DataTableCellStyleProperty
                lProcessedReportRepeaterNames.Add("KeepOriginal")
        End Select
        Select Case Me.ExpressionType
            ' RepeatedFilterValues shares no name with the data table kinds and gets only these
            ' three entries.
            Case ExpressionType.RepeatedFilterValues
                lProcessedReportRepeaterNames.Add("RepeatedValue")
                lProcessedReportRepeaterNames.Add("DatasourceName")
                lProcessedReportRepeaterNames.Add("FieldName")
        End Select

        'initialize global variables
        Me.InsertValueCmn_GlobalVariableValueItm.Tag = True

        'initialize local variables
        Select Case Me.ExpressionType
            ' For these two kinds every variable, datasource and repeated value entry is hidden,
            ' Tag and Visible together. The global variable entry set just above is switched off
            ' again here.
            Case ExpressionType.HubInputFieldCustomValue, ExpressionType.ReportParameter
                Me.InsertValueCmn_LocalVariableValueItm.Tag = False
                Me.InsertValueCmn_LocalVariableValueItm.Visible = False
                Me.InsertValueCmn_GlobalVariableValueItm.Tag = False
                Me.InsertValueCmn_GlobalVariableValueItm.Visible = False
                Me.InsertValueCmn_DatasourceFieldValueItm.Tag = False
                Me.InsertValueCmn_DatasourceFieldValueItm.Visible = False
                Me.InsertValueCmn_DatasourceVariableValueItm.Tag = False
                Me.InsertValueCmn_DatasourceVariableValueItm.Visible = False
                Me.InsertValueCmn_DatasourceObjectTitleItm.Tag = False
                Me.InsertValueCmn_DatasourceObjectTitleItm.Visible = False
                Me.InsertValueCmn_DatasourceObjectVisitorUrlItm.Tag = False
                Me.InsertValueCmn_DatasourceObjectVisitorUrlItm.Visible = False
                Me.InsertValueCmn_DatasourceEmbeddedReportIdItm.Tag = False
                Me.InsertValueCmn_DatasourceEmbeddedReportIdItm.Visible = False
                Me.InsertValueCmn_DatasourceExpressionResultItm.Tag = False
                Me.InsertValueCmn_DatasourceExpressionResultItm.Visible = False
                Me.InsertValueCmn_RepeatedValueItm.Tag = False
                Me.InsertValueCmn_RepeatedValueItm.Visible = False
            Case Else
                Using DataContext.CreateLock
                    ' Only datasources that report the Expressions feature are listed, sorted by
                    ' name. The list is read while the DataContext lock is held.
                    For Each lDatasource In (From qDatasource As DatasourceStructure In DataContext.Datasources Select qDatasource Where qDatasource.HasFeatures(DatasourceFeature.Expressions) Order By qDatasource.Name)
                        Dim lItem As New ToolStripMenuItem
                        lItem.Text = lDatasource.Name
                        lItem.Image = My.Resources.Image_Datasource_016
                        Me.InsertValueCmn_DatasourceExpressionResultItm.DropDownItems.Add(lItem)
                        ' All datasource entries share one handler, which reads the datasource
                        ' name back from the entry's Text.
                        AddHandler lItem.Click, AddressOf Me.InsertValueCmn_DatasourceExpressionResultItm_DatasourceItm_Click
                    Next
                End Using
                ' With no datasource that supports expressions, the parent entry would open an
                ' empty submenu, so it is hidden.
                If Me.InsertValueCmn_DatasourceExpressionResultItm.DropDownItems.Count = 0 Then
                    Me.InsertValueCmn_DatasourceExpressionResultItm.Tag = False
                    Me.InsertValueCmn_DatasourceExpressionResultItm.Visible = False
                End If
        End Select

        'initialize style property related items
        If Me.ExpressionType <> ExpressionType.DataTableCellStyleProperty Then
            Me.InsertValueCmn_ColorItm.Tag = False
            Me.InsertValueCmn_ColorItm.Visible = False
            Me.InsertValueCmn_HorizontalAlignmentItm.Tag = False
            Me.InsertValueCmn_HorizontalAlignmentItm.Visible = False
            Me.InsertValueCmn_VerticalAlignmentItm.Tag = False
            Me.InsertValueCmn_VerticalAlignmentItm.Visible = False
            Me.InsertValueCmn_LineTypeItm.Tag = False
            Me.InsertValueCmn_LineTypeItm.Visible = False
            Me.InsertValueCmn_DataTableCellTypeItm.Tag = False
            Me.InsertValueCmn_DataTableCellTypeItm.Visible = False
        End If

        'initialize culture name
        If Me.ExpressionType <> ExpressionType.CultureName Then
            Me.InsertValueCmn_CultureNameItm.Tag = False
            Me.InsertValueCmn_CultureNameItm.Visible = False
        End If

        'initialize report parameter
        Select Case Me.ExpressionType
            ' Only these kinds list report parameters. For every other kind the submenu stays
            ' empty, and the check after the repeated value section hides it.
            Case ExpressionType.DefaultDynamic, ExpressionType.FilterValue, ExpressionType.DataTableCellStyleProperty, ExpressionType.DataTableRowHeight, ExpressionType.DataTableColumnWidth, ExpressionType.DataTableColumnSelector, ExpressionType.DataTableCellSelectorCondition, ExpressionType.DataTablePostProcessor, ExpressionType.CultureName, ExpressionType.CustomDataTableCellValue
                Using DataContext.CreateLock
                    For Each lParameter In (From qParameter As ParameterStructure In DataContext.Report.Parameters Order By qParameter.Name)
                        Dim lItem As New ToolStripMenuItem
                        lItem.Text = lParameter.Name
                        lItem.Image = My.Resources.Image_Parameter_016
                        Me.InsertValueCmn_ReportParameterItm.DropDownItems.Add(lItem)
                        AddHandler lItem.Click, AddressOf Me.InsertValueCmn_ReportParameterItm_ParameterItm_Click
                    Next
                End Using
        End Select

        'initialize expression parameter
        If lProcessedReportRepeaterNames.Count > 0 Then
            ' Names are sorted alphabetically before being added. For a DataTableRowHeight
            ' expression the order is RowCount, RowNumber, Table.
            For Each lItemValue In (From qParameter As String In lProcessedReportRepeaterNames Order By qParameter)
                Dim lItem As New ToolStripMenuItem
                lItem.Text = lItemValue
                lItem.Image = My.Resources.Image_Parameter_016
                Me.InsertValueCmn_ExpressionParameterItm.DropDownItems.Add(lItem)
                AddHandler lItem.Click, AddressOf Me.InsertValueCmn_ExpressionParameterItm_ParameterItm_Click
            Next
        End If

        ' Kinds that added no name, such as DefaultDynamic, get no expression parameter entry.
        If lProcessedReportRepeaterNames.Count = 0 Then
            Me.InsertValueCmn_ExpressionParameterItm.Tag = False
            Me.InsertValueCmn_ExpressionParameterItm.Visible = False
        End If

        'initilize repeated value item
        Select Case Me.ExpressionType
            ' Repeated values are offered only for DefaultDynamic expressions. Every other kind
            ' hides the entry outright.
            Case ExpressionType.DefaultDynamic
                Using DataContext.CreateLock
                    ' For a report that is not template based the submenu stays empty, and the Tag
                    ' and Visible assignments after this block hide the entry.
                    If TypeOf (DataContext.Report) Is TemplateBasedReportStructure Then
                        For Each lReportElement In DataContext.TemplateBasedReport.Elements
                            If TypeOf (lReportElement) Is RepeaterReportElementStructure Then
                                For Each lLevel In CType(lReportElement, RepeaterReportElementStructure).Levels
                                    lAllReportRepeaters.Add(lLevel)
                                Next
                            End If
                        Next
                        ' Repeaters inside element groups are collected as well as top-level ones,
                        ' so nested repeaters are listed too.
                        For Each lElementGroup In DataContext.TemplateBasedReport.ElementGroups
                            For Each lReportElement In lElementGroup.Elements
                                If TypeOf (lReportElement) Is RepeaterReportElementStructure Then
                                    For Each lLevel In CType(lReportElement, RepeaterReportElementStructure).Levels
                                        lAllReportRepeaters.Add(lLevel)
                                    Next
                                End If
                            Next
                        Next
                        ' One entry is added per level, sorted by ValueName. Two levels with the
                        ' same ValueName produce two entries that insert the same text.
                        For Each lRepeaterLevel In (From qRepeatedValue As RepeaterReportElementLevelStructure In lAllReportRepeaters Order By qRepeatedValue.ValueName)
                            Dim lItem As New ToolStripMenuItem
                            lItem.Text = lRepeaterLevel.ValueName
                            lItem.Image = My.Resources.Image_ReportElement_Repeater_016
                            Me.InsertValueCmn_RepeatedValueItm.DropDownItems.Add(lItem)
                            AddHandler lItem.Click, AddressOf Me.InsertValueCmn_RepeatedValueItm_RepeatedValueItm_Click
                        Next
                    End If
                    ' Tag and Visible follow whether at least one level was found.
                    Me.InsertValueCmn_RepeatedValueItm.Tag = (Me.InsertValueCmn_RepeatedValueItm.DropDownItems.Count > 0)
                    Me.InsertValueCmn_RepeatedValueItm.Visible = (Me.InsertValueCmn_RepeatedValueItm.DropDownItems.Count > 0)
                End Using
            Case Else
                Me.InsertValueCmn_RepeatedValueItm.Tag = False
                Me.InsertValueCmn_RepeatedValueItm.Visible = False
        End Select

        ' Covers both kinds that never filled this submenu and reports with no parameters.
        If Me.InsertValueCmn_ReportParameterItm.DropDownItems.Count = 0 Then
            Me.InsertValueCmn_ReportParameterItm.Tag = False
            Me.InsertValueCmn_ReportParameterItm.Visible = False
        End If

        'update separators
        For Each lItem In Me.InsertValueCmn.Items
            ' A separator is shown only when some wanted menu entry lies between it and the
            ' previous shown separator and some wanted entry lies before the next separator.
            ' Example: A, sep1, B hidden, sep2, C. sep1 finds only hidden B before sep2, so it is
            ' hidden. sep2 looks back past the hidden sep1 to A and finds C after it, so exactly
            ' one separator stays between A and C.
            If TypeOf (lItem) Is ToolStripSeparator Then
                Dim lSeparatorItem As ToolStripSeparator = CType(lItem, ToolStripSeparator)
                lSeparatorItem.Tag = False
                ' Separators are handled top to bottom, so every earlier separator's Tag already
                ' holds its final visibility when HasVisibleItemsBefore checks it.
                lSeparatorItem.Visible = (Me.HasVisibleItemsBefore(lItem) AndAlso Me.HasVisibleItemsAfter(lItem))
                lSeparatorItem.Tag = lSeparatorItem.Visible
            End If
        Next

        lHasVisibleItems = False
        For Each lItem In Me.InsertValueCmn.Items
            ' Convert.ToBoolean turns a Tag of Nothing into False, so an entry without a Tag
            ' counts as hidden.
            If Convert.ToBoolean(DirectCast(lItem, ToolStripItem).Tag) Then
                lHasVisibleItems = True
                Exit For
            End If
        Next
        ' With no wanted entry the button stays disabled, so an empty menu can never open.
        Me.InsertValueBtn.Enabled = lHasVisibleItems

        ' The VB.NET set-up of the editor happens after the menu is built and before the base
        ' class initialization runs.
        Me.EditorEdt.InitializeVbNet()
        MyBase.Initialize()
    End Sub

    ''' <summary>
    ''' Walks the top-level entries up to pItem. The flag is set by any wanted menu entry and
    ''' cleared by any shown separator, so the result tells whether a wanted entry appears since the
    ''' last shown separator. Entries that are neither separators nor menu entries are ignored.
    ''' </summary>
    Private Function HasVisibleItemsBefore(ByVal pItem As ToolStripItem) As Boolean
        Dim lHasAfterVisibleItems As Boolean = False

        For Each lItem In Me.InsertValueCmn.Items
            If lItem Is pItem Then
                Return lHasAfterVisibleItems
            ElseIf TypeOf lItem Is ToolStripSeparator AndAlso CType(lItem, ToolStripSeparator).Tag Then
                lHasAfterVisibleItems = False
            ElseIf TypeOf lItem Is ToolStripMenuItem AndAlso CBool(CType(lItem, ToolStripMenuItem).Tag) Then
                lHasAfterVisibleItems = True
            End If
        Next
        Return lHasAfterVisibleItems
    End Function

    ''' <summary>
    ''' After pItem is found, returns True at the first wanted menu entry and False at the next
    ''' separator. If the end of the list comes first, False is returned, so a trailing separator is
    ''' always hidden.
    ''' </summary>
    Private Function HasVisibleItemsAfter(ByVal pItem As ToolStripItem) As Boolean
        Dim lFoundCurrentItem As Boolean = False
        Dim lHasAfterVisibleItems As Boolean = False

        For Each lItem In Me.InsertValueCmn.Items
            If lItem Is pItem Then
                lFoundCurrentItem = True
            ElseIf lFoundCurrentItem Then
                If TypeOf lItem Is ToolStripSeparator Then
                    ' Any following separator ends the search, whatever its own Tag, because the
                    ' items beyond it belong to another group.
                    Return lHasAfterVisibleItems
                ElseIf TypeOf lItem Is ToolStripMenuItem AndAlso CBool(CType(lItem, ToolStripMenuItem).Tag) Then
                    Return True
                End If
            End If
        Next
        Return lHasAfterVisibleItems
    End Function


    ''' <summary>
    ''' Every position is derived from the cancel button in the bottom-right corner, so it must be
    ''' placed first. The editor comes after the insert and OK buttons because its size depends on
    ''' both. Example at a scale of 1 with a 784×361 client area: cancel sits at left 746, top 325,
    ''' OK at left 715, and the editor is 731×310 at (10,10).
    ''' </summary>
    Friend Overrides Sub PerformLayouting()
        'button cancel button
        With Me.CancelBtn
            .Width = Me.DpiContext.Scale(28)
            .Height = Me.DpiContext.Scale(26)
            ' The right and bottom edges keep a 10-unit margin. Example: 784 − 10 − 28 = 746.
            .Left = Me.ClientRectangle.Width - Me.DpiContext.Scale(10) - .Width
            .Top = Me.ClientRectangle.Height - Me.DpiContext.Scale(10) - .Height
            .Image = Me.DpiContext.Scale(My.Resources.Image_Cancel_016)
        End With

        'button okay button
        With Me.OkayBtn
            .Width = Me.CancelBtn.Width
            .Height = Me.CancelBtn.Height
            ' OK sits 3 units left of cancel, so at a scale of 1 it is 746 − 3 − 28 = 715.
            .Left = Me.CancelBtn.Left - Me.DpiContext.Scale(3) - .Width
            .Top = Me.CancelBtn.Top
            .Image = Me.DpiContext.Scale(My.Resources.Image_Okay_016)
        End With

        'button insert value btn 
        With Me.InsertValueBtn
            .Width = Me.CancelBtn.Width
            .Height = Me.CancelBtn.Height
            ' The insert button shares cancel's column at the top right, so the editor's width can
            ' be measured against it.
            .Left = Me.CancelBtn.Left
            .Top = Me.DpiContext.Scale(10)
            .Image = Me.DpiContext.Scale(My.Resources.Image_InsertText_016)
        End With

        'editor editor
        With Me.EditorEdt
            ' The 15-unit subtraction is the 10-unit left margin plus a 5-unit gap. Example: width
            ' 746 − 15 = 731 ends at 741, 5 units short of the insert button, and height 325 − 15
            ' = 310 ends 5 units above the bottom buttons.
            .Width = Me.InsertValueBtn.Left - Me.DpiContext.Scale(15)
            .Height = Me.OkayBtn.Top - Me.DpiContext.Scale(15)
            .Left = Me.DpiContext.Scale(10)
            .Top = Me.DpiContext.Scale(10)
            .FontSize = Me.DpiContext.Scale(12)
        End With

        'button validate syntax button 
        With Me.ValidateSyntaxBtn
            ' The validate button mirrors OK's size and row but aligns with the editor's left
            ' edge.
            .Left = Me.EditorEdt.Left
            .Top = Me.OkayBtn.Top
            .Width = Me.OkayBtn.Width
            .Height = Me.OkayBtn.Height
            .Image = Me.DpiContext.Scale(My.Resources.Image_ValidateSyntax_016)
        End With

        'main context
        Me.InsertValueCmn.Font = FontManager.GetNormalUiFont(9, FontStyle.Regular)
    End Sub

    ''' <summary>
    ''' Every menu action goes through here. pCaretOffset is passed straight to the editor's Insert,
    ''' and focus returns to the editor so the user can keep typing after the menu closes.
    ''' </summary>
    Private Sub InsertCode(ByVal pCode As String, Optional ByVal pCaretOffset As Integer = 0)
        Me.EditorEdt.Insert(pCode, pCaretOffset)
        Me.EditorEdt.Focus()
    End Sub

    Private Sub ExpressionEditorForm_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Layout is computed only from the client size, so it is simply repeated on every resize.
        Me.PerformLayouting()
    End Sub

    Private Sub CancelBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelBtn.Click
        ' m_Expression is not touched here. Only OkayBtn_Click writes the code back itself.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub OkayBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OkayBtn.Click
        ' When no structure was assigned, nothing is written here. The caller then gets a new
        ' structure from the Expression getter, which reads the editor text.
        If Me.m_Expression IsNot Nothing Then
            Me.m_Expression.Code = Me.ExpressionCode
        End If
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub InsertValueBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles InsertValueBtn.Click
        Me.InsertValueCmn.Show(Me.InsertValueBtn, 0, Me.InsertValueBtn.Height)
    End Sub

    Private Sub ValidateSyntaxBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ValidateSyntaxBtn.Click
        ' Validation runs on a throwaway structure built from the current text, so checking syntax
        ' never changes the held expression.
        UiSupporter.PerformSyntaxValidation(New ExpressionStructure(Me.ExpressionCode), Guid.Empty, String.Empty, String.Empty)
    End Sub

    Private Sub InsertValueCmn_LocalVariableValueItm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InsertValueCmn_LocalVariableValueItm.Click
        Dim lForm As New BrowseLocalVariableForm
        If lForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Using DataContext.CreateLock
                ' Inserted form is [LocalVariable].[name], using the name the browse dialog
                ' returns.
                Me.InsertCode("[LocalVariable].[" & lForm.VariableName & "]")
            End Using
        End If
    End Sub

    Private Sub InsertValueCmn_GlobalVariableValueItm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InsertValueCmn_GlobalVariableValueItm.Click
        Dim lForm As New BrowseGlobalVariableForm
        If lForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Using DataContext.CreateLock
                Me.InsertCode("[GlobalVariable].[" & lForm.Value.Name & "]")
            End Using
        End If
    End Sub

    Private Sub InsertValueCmn_DatasourceFieldValueItm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InsertValueCmn_DatasourceFieldValueItm.Click
        Dim lForm As New BrowseDatasourceFieldForm
        If lForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Using DataContext.CreateLock
                ' The dialog returns a datasource id, which is turned into the datasource's
                ' current name while the lock is held. Example: a field Amount in a datasource
                ' named Sales inserts [Datasource].[Sales].[Field].[Amount].
                Me.InsertCode("[Datasource].[" & DataContext.GetDatasource(lForm.Value.DatasourceId).Name & "].[Field].[" & lForm.Value.FieldName & "]")
            End Using
        End If
    End Sub

    Private Sub InsertValueCmn_DatasourceVariableValueItm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InsertValueCmn_DatasourceVariableValueItm.Click
        Dim lForm As New BrowseDatasourceVariableForm
        If lForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Using DataContext.CreateLock
                Me.InsertCode("[Datasource].[" & DataContext.GetDatasource(lForm.Value.DatasourceId).Name & "].[Variable].[" & lForm.Value.VariableName & "]")
            End Using
        End If
    End Sub

    Private Sub InsertValueCmn_DatasourceObjectTitleItm_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles InsertValueCmn_DatasourceObjectTitleItm.Click
        ' The browse dialog is limited to object types with the HasTitle feature. The visitor URL
        ' entry below uses SupportsVisitorUrl in the same way.
        Dim lForm As New BrowseDatasourceObjectForm(String.Empty, DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType.HasTitle)
        If lForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Using DataContext.CreateLock
                Me.InsertCode("[Datasource].[" & DataContext.GetDatasource(lForm.Value.DatasourceId).Name & "].[ObjectTitle].[" & lForm.Value.ObjectId & "]")
            End Using
        End If
    End Sub

    Private Sub InsertValueCmn_DatasourceObjectVisitorUrlItm_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles InsertValueCmn_DatasourceObjectVisitorUrlItm.Click
        Dim lForm As New BrowseDatasourceObjectForm(String.Empty, DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType.SupportsVisitorUrl)
        If lForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Using DataContext.CreateLock
                Me.InsertCode("[Datasource].[" & DataContext.GetDatasource(lForm.Value.DatasourceId).Name & "].[VisitorURL].[" & lForm.Value.ObjectId & "]")
            End Using
        End If
    End Sub

    Private Sub InsertValueCmn_DatasourceEmbeddedReportIdItm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InsertValueCmn_DatasourceEmbeddedReportIdItm.Click
        Dim lForm As New BrowseDatasourceReportForm
        If lForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' The report id is wrapped in double quotes (Chr(34)), so it enters the code as a
            ' string literal rather than as a bracketed reference.
            Me.InsertCode(Chr(34) & lForm.Value.ReportId & Chr(34))
        End If
    End Sub

    Private Sub InsertValueCmn_DatasourceExpressionResultItm_DatasourceItm_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The datasource name comes from the clicked entry's Text. The reference ends with an
        ' empty [] to be completed by the user, and this is the only call that passes a nonzero
        ' caret offset (−1).
        Me.InsertCode("[Datasource].[" & CType(sender, ToolStripMenuItem).Text & "].[Expression].[]", -1)
    End Sub

    Private Sub InsertValueCmn_ReportParameterItm_ParameterItm_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.InsertCode("[ReportParameter].[" & CType(sender, ToolStripMenuItem).Text & "]")
    End Sub

    Private Sub InsertValueCmn_ExpressionParameterItm_ParameterItm_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Expression parameters are inserted as a bare bracketed name, for example [RowNumber],
        ' with no prefix segment.
        Me.InsertCode("[" & CType(sender, ToolStripMenuItem).Text & "]")
    End Sub

    Private Sub InsertValueCmn_RepeatedValueItm_RepeatedValueItm_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Inserts [RepeatedValue].[name], taking the level's ValueName from the entry's Text.
        Me.InsertCode("[RepeatedValue].[" & CType(sender, ToolStripMenuItem).Text & "]")
    End Sub

    Private Sub InsertValueCmn_ColorItm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InsertValueCmn_ColorItm.Click
        If Me.ColorDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' The chosen color is written as decimal components. Example: R 255, G 128, B 0
            ' inserts Rgb(255, 128, 0).
            Me.InsertCode("Rgb(" & Me.ColorDlg.Color.R.ToString & ", " & Me.ColorDlg.Color.G.ToString & ", " & Me.ColorDlg.Color.B.ToString & ")")
        End If
    End Sub

    Private Sub InsertValueCmn_HorizontalAlignmentItm_LeftItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_HorizontalAlignmentItm_LeftItm.Click
        ' The enum member's numeric value is inserted as a decimal number, not its name. The same
        ' pattern is used for every alignment, line type and cell type entry below.
        Me.InsertCode(Convert.ToByte(HorizontalContentAlignment.Left).ToString)
    End Sub
    Private Sub InsertValueCmn_HorizontalAlignmentItm_CenteredItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_HorizontalAlignmentItm_CenteredItm.Click
        Me.InsertCode(Convert.ToByte(HorizontalContentAlignment.Centered).ToString)
    End Sub
    Private Sub InsertValueCmn_HorizontalAlignmentItm_RightItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_HorizontalAlignmentItm_RightItm.Click
        Me.InsertCode(Convert.ToByte(HorizontalContentAlignment.Right).ToString)
    End Sub
    Private Sub InsertValueCmn_HorizontalAlignmentItm_JustifiedItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_HorizontalAlignmentItm_JustifiedItm.Click
        Me.InsertCode(Convert.ToByte(HorizontalContentAlignment.Justified).ToString)
    End Sub

    Private Sub InsertValueCmn_VerticalAlignmentItm_TopItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_VerticalAlignmentItm_TopItm.Click
        Me.InsertCode(Convert.ToByte(VerticalContentAlignment.Top).ToString)
    End Sub
    Private Sub InsertValueCmn_VerticalAlignmentItm_MiddleItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_VerticalAlignmentItm_MiddleItm.Click
        Me.InsertCode(Convert.ToByte(VerticalContentAlignment.Middle).ToString)
    End Sub
    Private Sub InsertValueCmn_VerticalAlignmentItm_BottomItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_VerticalAlignmentItm_BottomItm.Click
        Me.InsertCode(Convert.ToByte(VerticalContentAlignment.Bottom).ToString)
    End Sub

    Private Sub InsertValueCmn_LineTypeItm_NoneItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_LineTypeItm_NoneItm.Click
        Me.InsertCode(Convert.ToByte(LineType.None).ToString)
    End Sub
    Private Sub InsertValueCmn_LineTypeItm_SingleSolidItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_LineTypeItm_SingleSolidItm.Click
        Me.InsertCode(Convert.ToByte(LineType.SingleSolid).ToString)
    End Sub
    Private Sub InsertValueCmn_LineTypeItm_SingleDashedItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_LineTypeItm_SingleDashedItm.Click
        Me.InsertCode(Convert.ToByte(LineType.SingleDashed).ToString)
    End Sub
    Private Sub InsertValueCmn_LineTypeItm_SingleDottedItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_LineTypeItm_SingleDottedItm.Click
        Me.InsertCode(Convert.ToByte(LineType.SingleDotted).ToString)
    End Sub
    Private Sub InsertValueCmn_LineTypeItm_DoubleSolidItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_LineTypeItm_DoubleSolidItm.Click
        Me.InsertCode(Convert.ToByte(LineType.DoubleSolid).ToString)
    End Sub

    Private Sub InsertValueCmn_DataTableCellTypeItm_DataTopHeaderItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_DataTableCellTypeItm_DataTopHeaderItm.Click
        Me.InsertCode(Convert.ToByte(DataTableCellType.DataTopHeader).ToString)
    End Sub
    Private Sub InsertValueCmn_DataTableCellTypeItm_TotalsTopHeaderItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_DataTableCellTypeItm_TotalsTopHeaderItm.Click
        Me.InsertCode(Convert.ToByte(DataTableCellType.TotalsTopHeader).ToString)
    End Sub
    Private Sub InsertValueCmn_DataTableCellTypeItm_SubTotalsTopHeaderItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_DataTableCellTypeItm_SubTotalsTopHeaderItm.Click
        Me.InsertCode(Convert.ToByte(DataTableCellType.SubTotalsTopHeader).ToString)
    End Sub
    Private Sub InsertValueCmn_DataTableCellTypeItm_DataLeftHeaderItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_DataTableCellTypeItm_DataLeftHeaderItm.Click
        Me.InsertCode(Convert.ToByte(DataTableCellType.DataLeftHeader).ToString)
    End Sub
    Private Sub InsertValueCmn_DataTableCellTypeItm_TotalsLeftHeaderItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_DataTableCellTypeItm_TotalsLeftHeaderItm.Click
        Me.InsertCode(Convert.ToByte(DataTableCellType.TotalsLeftHeader).ToString)
    End Sub
    Private Sub InsertValueCmn_DataTableCellTypeItm_SubTotalsLeftHeaderItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_DataTableCellTypeItm_SubTotalsLeftHeaderItm.Click
        Me.InsertCode(Convert.ToByte(DataTableCellType.SubTotalsLeftHeader).ToString)
    End Sub
    Private Sub InsertValueCmn_DataTableCellTypeItm_DataItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_DataTableCellTypeItm_DataItm.Click
        Me.InsertCode(Convert.ToByte(DataTableCellType.Data).ToString)
    End Sub
    Private Sub InsertValueCmn_DataTableCellTypeItm_TotalItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_DataTableCellTypeItm_TotalItm.Click
        Me.InsertCode(Convert.ToByte(DataTableCellType.Total).ToString)
    End Sub
    Private Sub InsertValueCmn_DataTableCellTypeItm_SubTotalItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_DataTableCellTypeItm_SubTotalItm.Click
        Me.InsertCode(Convert.ToByte(DataTableCellType.SubTotal).ToString)
    End Sub
    Private Sub InsertValueCmn_DataTableCellTypeItm_FillerItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_DataTableCellTypeItm_FillerItm.Click
        Me.InsertCode(Convert.ToByte(DataTableCellType.Filler).ToString)
    End Sub

    Private Sub InsertValueCmn_CultureNameItm_Click(sender As Object, e As EventArgs) Handles InsertValueCmn_CultureNameItm.Click
        Dim lForm As New BrowseCultureForm
        If lForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' The culture name is quoted like the report id, so it enters the code as a string
            ' literal.
            Me.InsertCode(Chr(34) & lForm.Value.Name & Chr(34))
        End If
    End Sub
End Class
End Namespace
