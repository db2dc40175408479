' Edits a pivot-settings structure through a stacked property grid of field editors. The Value
' setter copies each structure member into its field, and the getter builds a new structure from
' the fields. SetConfiguration stores two permission flags and calls UpdateUi, which shows or
' hides fields based on those flags and the current field values. Each of the five handled fields
' reruns UpdateUi when a value is committed, so visibility follows edits. LoadSupportingData fills
' the two alignment drop-downs with localized choices.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Runtime

Namespace Ui
    Friend Class DataTablePivotSettingsPropertyGridEditor
        Inherits StackedPropertyGridEditor

#Region "Properties"
        Friend Property Value As DataTablePivotSettingsStructure
            Get
                ' Each read builds a fresh instance from the current field values, so later edits
                ' in the grid do not change a structure already returned.
                Dim lValue As New DataTablePivotSettingsStructure()
                lValue.ExpandAllLeftDimensions = ExpandAllLeftDimensionsFld.Value()
                lValue.LeftDimensionExpansionLevel = LeftDimensionExpansionLevelFld.Value
                lValue.ExpandAllTopDimensions = ExpandAllTopDimensionsFld.Value
                lValue.TopDimensionExpansionLevel = TopDimensionExpansionLevelFld.Value
                lValue.IndentRows = IndentRowsFld.Value
                ' While rows are indented, left merging is forced off and its alignment reset to
                ' Middle, whatever the hidden merge fields still hold.
                If lValue.IndentRows Then
                    lValue.MergeLeftDimensions = False
                    lValue.MergedLeftDimensionVerticalAlignment = VerticalContentAlignment.Middle
                Else
                    lValue.MergeLeftDimensions = MergeLeftDimensionsFld.Value
                    ' The drop-down's stored item value is converted through Byte into the
                    ' alignment enum, matching the enum values passed to AddItems in
                    ' LoadSupportingData.
                    lValue.MergedLeftDimensionVerticalAlignment = CType(CType(MergedLeftDimensionVerticalAlignmentFld.Value(), Byte), QuabeTor.Interop.VerticalContentAlignment)
                End If
                lValue.MergeTopDimensions = MergeTopDimensionsFld.Value
                lValue.MergedTopDimensionHorizontalAlignment = CType(CType(MergedTopDimensionHorizontalAlignmentFld.Value(), Byte), QuabeTor.Interop.HorizontalContentAlignment)
                Return lValue
            End Get
            Set(value As DataTablePivotSettingsStructure)
                Dim lValue As DataTablePivotSettingsStructure = value
                ' Nothing is treated as a default structure, so all fields are reset instead of
                ' throwing. The setter does not refresh visibility; that happens only through
                ' UpdateUi.
                If lValue Is Nothing Then
                    lValue = New DataTablePivotSettingsStructure()
                End If
                ExpandAllLeftDimensionsFld.Value = lValue.ExpandAllLeftDimensions
                LeftDimensionExpansionLevelFld.Value = lValue.LeftDimensionExpansionLevel
                ExpandAllTopDimensionsFld.Value = lValue.ExpandAllTopDimensions
                TopDimensionExpansionLevelFld.Value = lValue.TopDimensionExpansionLevel
                IndentRowsFld.Value = lValue.IndentRows
                MergeLeftDimensionsFld.Value = lValue.MergeLeftDimensions
                MergedLeftDimensionVerticalAlignmentFld.Value = lValue.MergedLeftDimensionVerticalAlignment
                MergeTopDimensionsFld.Value = lValue.MergeTopDimensions
                MergedTopDimensionHorizontalAlignmentFld.Value = lValue.MergedTopDimensionHorizontalAlignment
            End Set
        End Property

        ''' <summary>
        ''' Defaults to False, so until SetConfiguration is called, UpdateUi hides the expansion
        ''' fields.
        ''' </summary>
        Private Property AllowCustomExpansionSettings As Boolean = False

        ''' <summary>
        ''' Defaults to False, so until SetConfiguration is called, UpdateUi hides IndentRows and
        ''' forces its value to False.
        ''' </summary>
        Private Property AllowIndentRows As Boolean = False
#End Region

        Sub New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Both flags are stored before UpdateUi runs, because UpdateUi reads them to decide which
        ''' fields are visible.
        ''' </summary>
        Friend Sub SetConfiguration(pAllowCustomExpansionSettings As Boolean, pAllowIndentRows As Boolean)
            AllowCustomExpansionSettings = pAllowCustomExpansionSettings
            AllowIndentRows = pAllowIndentRows
            UpdateUi()
        End Sub

        ''' <summary>
        ''' Each call runs ClearItems and SelectFirst, so a selection made before this runs is
        ''' replaced by Top and Left.
        ''' </summary>
        Friend Overrides Sub LoadSupportingData()
            MyBase.LoadSupportingData()
            With MergedLeftDimensionVerticalAlignmentFld
                .ClearItems()
                .AddItems(New DropDownItem() {New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.VerticalContentAlignment.Top@]"), VerticalContentAlignment.Top),
                                              New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.VerticalContentAlignment.Middle@]"), VerticalContentAlignment.Middle),
                                              New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.VerticalContentAlignment.Bottom@]"), VerticalContentAlignment.Bottom)})
                .SelectFirst()
            End With
            With MergedTopDimensionHorizontalAlignmentFld
                .ClearItems()
                .AddItems(New DropDownItem() {New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.HorizontalContentAlignment.Left@]"), HorizontalContentAlignment.Left),
                                              New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.HorizontalContentAlignment.Centered@]"), HorizontalContentAlignment.Centered),
                                              New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.HorizontalContentAlignment.Right@]"), HorizontalContentAlignment.Right),
                                              New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.HorizontalContentAlignment.Justified@]"), HorizontalContentAlignment.Justified)})
                .SelectFirst()
            End With
        End Sub
        Friend Overrides Sub UpdateUi()
            ' All visibility changes run inside the grid's update context, which the Using block
            ' disposes even if a step throws.
            Using Grid.CreateUpdateContext()
                MyBase.UpdateUi()
                ' These two lines set the level fields' visibility for the case where custom
                ' expansion is allowed. The Else branch then hides them.
                LeftDimensionExpansionLevelFld.Visible = Not ExpandAllLeftDimensionsFld.Value
                TopDimensionExpansionLevelFld.Visible = Not ExpandAllTopDimensionsFld.Value
                If AllowCustomExpansionSettings Then
                    ExpandAllLeftDimensionsFld.Visible = True
                    ExpandAllTopDimensionsFld.Visible = True
                    LeftDimensionExpansionLevelFld.Visible = Not ExpandAllLeftDimensionsFld.Value
                    TopDimensionExpansionLevelFld.Visible = Not ExpandAllTopDimensionsFld.Value
                    MergedLeftDimensionVerticalAlignmentFld.Visible = MergeLeftDimensionsFld.Value
                    MergedTopDimensionHorizontalAlignmentFld.Visible = MergeTopDimensionsFld.Value
                Else
                    ExpandAllLeftDimensionsFld.Visible = False
                    ExpandAllTopDimensionsFld.Visible = False
                    LeftDimensionExpansionLevelFld.Visible = False
                    TopDimensionExpansionLevelFld.Visible = False
                End If
                ' Example: with AllowIndentRows True, IndentRows is hidden when
                ' MergeLeftDimensions is checked and shown when it is unchecked.
                IndentRowsFld.Visible = AllowIndentRows AndAlso Not MergeLeftDimensionsFld.Value
                If Not AllowIndentRows Then
                    ' Clearing the value, not just hiding it, keeps the getter from reporting
                    ' indented rows when they are not allowed. It also keeps MergeLeftDimensions
                    ' visible on the next line.
                    IndentRowsFld.Value = False
                End If

                ' Example: if AllowIndentRows is True and IndentRows is checked, the merge field
                ' is hidden. If AllowIndentRows is False, the merge field always shows.
                MergeLeftDimensionsFld.Visible = Not AllowIndentRows OrElse Not IndentRowsFld.Value
                ' This overrides the visibility set in the branch above: the left alignment shows
                ' whenever the merge checkbox shows and is checked.
                MergedLeftDimensionVerticalAlignmentFld.Visible = MergeLeftDimensionsFld.Visible AndAlso MergeLeftDimensionsFld.Value
            End Using
        End Sub

        ''' <summary>
        ''' Each ValueCommitted handler reruns UpdateUi, so dependent fields appear or hide as soon
        ''' as a value is committed.
        ''' </summary>
        Private Sub ExpandAllLeftDimensionsFld_ValueCommitted(pEditor As PropertyGridEditor) Handles ExpandAllLeftDimensionsFld.ValueCommitted
            UpdateUi()
        End Sub

        Private Sub ExpandAllTopDimensionsFld_ValueCommitted(pEditor As PropertyGridEditor) Handles ExpandAllTopDimensionsFld.ValueCommitted
            UpdateUi()
        End Sub

        Private Sub IndentRowsFld_ValueCommitted(pEditor As PropertyGridEditor) Handles IndentRowsFld.ValueCommitted
            UpdateUi()
        End Sub

        Private Sub MergeLeftDimensionsFld_ValueCommitted(pEditor As PropertyGridEditor) Handles MergeLeftDimensionsFld.ValueCommitted
            UpdateUi()
        End Sub

        Private Sub MergeTopDimensionsFld_ValueCommitted(pEditor As PropertyGridEditor) Handles MergeTopDimensionsFld.ValueCommitted
            UpdateUi()
        End Sub

    End Class
End Namespace
