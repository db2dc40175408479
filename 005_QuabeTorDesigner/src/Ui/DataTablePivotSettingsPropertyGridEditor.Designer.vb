Namespace Ui
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Friend Class DataTablePivotSettingsPropertyGridEditor
        Inherits StackedPropertyGridEditor

        Friend WithEvents ExpandAllLeftDimensionsFld As CheckboxPropertyGridEditor
        Friend WithEvents LeftDimensionExpansionLevelFld As NumberPropertyGridEditor
        Friend WithEvents TopDimensionExpansionLevelFld As NumberPropertyGridEditor
        Friend WithEvents ExpandAllTopDimensionsFld As CheckboxPropertyGridEditor
        Friend WithEvents IndentRowsFld As CheckboxPropertyGridEditor
        Friend WithEvents MergeLeftDimensionsFld As CheckboxPropertyGridEditor
        Friend WithEvents MergedLeftDimensionVerticalAlignmentFld As DropDownPropertyGridEditor
        Friend WithEvents MergedTopDimensionHorizontalAlignmentFld As DropDownPropertyGridEditor
        Friend WithEvents MergeTopDimensionsFld As CheckboxPropertyGridEditor

        Private components As System.ComponentModel.IContainer
        <System.Diagnostics.DebuggerNonUserCode()>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing AndAlso components IsNot Nothing Then
                    components.Dispose()
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub
        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Me.ExpandAllLeftDimensionsFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
            Me.LeftDimensionExpansionLevelFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor()
            Me.TopDimensionExpansionLevelFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor()
            Me.ExpandAllTopDimensionsFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
            Me.IndentRowsFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
            Me.MergeLeftDimensionsFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
            Me.MergedLeftDimensionVerticalAlignmentFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
            Me.MergedTopDimensionHorizontalAlignmentFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
            Me.MergeTopDimensionsFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
            Me.SuspendLayout()
            '
            'ExpandAllLeftDimensionsFld
            '
            Me.ExpandAllLeftDimensionsFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.ExpandAllLeftDimensionsFld.Location = New System.Drawing.Point(3, 3)
            Me.ExpandAllLeftDimensionsFld.Name = "ExpandAllLeftDimensionsFld"
            Me.ExpandAllLeftDimensionsFld.Size = New System.Drawing.Size(502, 24)
            Me.ExpandAllLeftDimensionsFld.TabIndex = 0
            Me.ExpandAllLeftDimensionsFld.Title = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.ExpandAllLeftDimensions.T" &
    "itle@]"
            Me.ExpandAllLeftDimensionsFld.Tooltip = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.ExpandAllLeftDimensions.T" &
    "ooltip@]"
            Me.ExpandAllLeftDimensionsFld.Value = False
            '
            'LeftDimensionExpansionLevelFld
            '
            Me.LeftDimensionExpansionLevelFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.LeftDimensionExpansionLevelFld.Location = New System.Drawing.Point(3, 33)
            Me.LeftDimensionExpansionLevelFld.MaximumNumber = 100
            Me.LeftDimensionExpansionLevelFld.MinimumNumber = 0
            Me.LeftDimensionExpansionLevelFld.Name = "LeftDimensionExpansionLevelFld"
            Me.LeftDimensionExpansionLevelFld.Size = New System.Drawing.Size(496, 23)
            Me.LeftDimensionExpansionLevelFld.TabIndex = 1
            Me.LeftDimensionExpansionLevelFld.Title = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.LeftDimensionExpansionLev" &
    "el.Title@]"
            Me.LeftDimensionExpansionLevelFld.Tooltip = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.LeftDimensionExpansionLev" &
    "el.Tooltip@]"
            Me.LeftDimensionExpansionLevelFld.Value = 0
            '
            'TopDimensionExpansionLevelFld
            '
            Me.TopDimensionExpansionLevelFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.TopDimensionExpansionLevelFld.Location = New System.Drawing.Point(3, 92)
            Me.TopDimensionExpansionLevelFld.MaximumNumber = 100
            Me.TopDimensionExpansionLevelFld.MinimumNumber = 0
            Me.TopDimensionExpansionLevelFld.Name = "TopDimensionExpansionLevelFld"
            Me.TopDimensionExpansionLevelFld.Size = New System.Drawing.Size(496, 23)
            Me.TopDimensionExpansionLevelFld.TabIndex = 3
            Me.TopDimensionExpansionLevelFld.Title = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.TopDimensionExpansionLevel" &
    ".Title@]"
            Me.TopDimensionExpansionLevelFld.Tooltip = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.TopDimensionExpansionLevel" &
    ".Tooltip@]"
            Me.TopDimensionExpansionLevelFld.Value = 0
            '
            'ExpandAllTopDimensionsFld
            '
            Me.ExpandAllTopDimensionsFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.ExpandAllTopDimensionsFld.Location = New System.Drawing.Point(3, 62)
            Me.ExpandAllTopDimensionsFld.Name = "ExpandAllTopDimensionsFld"
            Me.ExpandAllTopDimensionsFld.Size = New System.Drawing.Size(502, 24)
            Me.ExpandAllTopDimensionsFld.TabIndex = 2
            Me.ExpandAllTopDimensionsFld.Title = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.ExpandAllTopDimensions.Ti" &
    "tle@]"
            Me.ExpandAllTopDimensionsFld.Tooltip = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.ExpandAllTopDimensions.To" &
    "oltip@]"
            Me.ExpandAllTopDimensionsFld.Value = False
            '
            'IndentRowsFld
            '
            Me.IndentRowsFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.IndentRowsFld.Location = New System.Drawing.Point(0, 121)
            Me.IndentRowsFld.Name = "IndentRowsFld"
            Me.IndentRowsFld.Size = New System.Drawing.Size(502, 24)
            Me.IndentRowsFld.TabIndex = 4
            Me.IndentRowsFld.Title = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.IndentRows.Title@]"
            Me.IndentRowsFld.Tooltip = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.IndentRows.Tooltip@]"
            Me.IndentRowsFld.Value = False
            '
            'MergeLeftDimensionsFld
            '
            Me.MergeLeftDimensionsFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.MergeLeftDimensionsFld.Location = New System.Drawing.Point(3, 151)
            Me.MergeLeftDimensionsFld.Name = "MergeLeftDimensionsFld"
            Me.MergeLeftDimensionsFld.Size = New System.Drawing.Size(502, 24)
            Me.MergeLeftDimensionsFld.TabIndex = 5
            Me.MergeLeftDimensionsFld.Title = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.MergeLeftDimensions.Titl" &
    "e@]"
            Me.MergeLeftDimensionsFld.Tooltip = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.MergeLeftDimensions.Tool" &
    "tip@]"
            Me.MergeLeftDimensionsFld.Value = False
            '
            'MergedLeftDimensionVerticalAlignmentFld
            '
            Me.MergedLeftDimensionVerticalAlignmentFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.MergedLeftDimensionVerticalAlignmentFld.Location = New System.Drawing.Point(3, 181)
            Me.MergedLeftDimensionVerticalAlignmentFld.Name = "MergedLeftDimensionVerticalAlignmentFld"
            Me.MergedLeftDimensionVerticalAlignmentFld.Size = New System.Drawing.Size(460, 28)
            Me.MergedLeftDimensionVerticalAlignmentFld.TabIndex = 6
            Me.MergedLeftDimensionVerticalAlignmentFld.Title = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.MergedLeftDimensionVertica" &
    "lAlignment.Title@]"
            Me.MergedLeftDimensionVerticalAlignmentFld.Tooltip = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.MergedLeftDimensionVertica" &
    "lAlignment.Tooltip@]"
            '
            'MergedTopDimensionHorizontalAlignmentFld
            '
            Me.MergedTopDimensionHorizontalAlignmentFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.MergedTopDimensionHorizontalAlignmentFld.Location = New System.Drawing.Point(3, 245)
            Me.MergedTopDimensionHorizontalAlignmentFld.Name = "MergedTopDimensionHorizontalAlignmentFld"
            Me.MergedTopDimensionHorizontalAlignmentFld.Size = New System.Drawing.Size(460, 28)
            Me.MergedTopDimensionHorizontalAlignmentFld.TabIndex = 8
            Me.MergedTopDimensionHorizontalAlignmentFld.Title = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.MergedTopDimensionHorizont" &
    "alAlignment.Title@]"
            Me.MergedTopDimensionHorizontalAlignmentFld.Tooltip = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.MergedTopDimensionHorizont" &
    "alAlignment.Title@]"
            '
            'MergeTopDimensionsFld
            '
            Me.MergeTopDimensionsFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.MergeTopDimensionsFld.Location = New System.Drawing.Point(3, 215)
            Me.MergeTopDimensionsFld.Name = "MergeTopDimensionsFld"
            Me.MergeTopDimensionsFld.Size = New System.Drawing.Size(502, 24)
            Me.MergeTopDimensionsFld.TabIndex = 7
            Me.MergeTopDimensionsFld.Title = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.MergeTopDimensions.Title@" &
    "]"
            Me.MergeTopDimensionsFld.Tooltip = "[@Designer.Ui.DataTablePivotSettingsPropertyGridEditor.MergeTopDimensions.Toolti" &
    "p@]"
            Me.MergeTopDimensionsFld.Value = False
            '
            'DataTablePivotSettingsPropertyGridEditor
            '
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
            Me.Controls.Add(Me.MergedTopDimensionHorizontalAlignmentFld)
            Me.Controls.Add(Me.MergeTopDimensionsFld)
            Me.Controls.Add(Me.MergedLeftDimensionVerticalAlignmentFld)
            Me.Controls.Add(Me.MergeLeftDimensionsFld)
            Me.Controls.Add(Me.IndentRowsFld)
            Me.Controls.Add(Me.TopDimensionExpansionLevelFld)
            Me.Controls.Add(Me.ExpandAllTopDimensionsFld)
            Me.Controls.Add(Me.LeftDimensionExpansionLevelFld)
            Me.Controls.Add(Me.ExpandAllLeftDimensionsFld)
            Me.Name = "DataTablePivotSettingsPropertyGridEditor"
            Me.Size = New System.Drawing.Size(502, 280)
            Me.ResumeLayout(False)

        End Sub

    End Class

End Namespace
