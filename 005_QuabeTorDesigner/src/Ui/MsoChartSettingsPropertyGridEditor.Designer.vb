Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MsoChartSettingsPropertyGridEditor
    Inherits StackedPropertyGridEditor

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TitleFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.PrimaryAxisMinValueFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.PrimaryAxisMaxValueFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.PrimaryAxisLineColorFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.SecondaryAxisLineColorFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.SecondaryAxisMaxValueFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.SecondaryAxisMinValueFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.SeriesLineColorsFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.SeriesFillColorsFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.TransformSecondColumnToSeriesFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.SuspendLayout()
        '
        'TitleFld
        '
        Me.TitleFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.TitleFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.TitleFld.Location = New System.Drawing.Point(0, 3)
        Me.TitleFld.Name = "TitleFld"
        Me.TitleFld.Size = New System.Drawing.Size(502, 24)
        Me.TitleFld.TabIndex = 0
        Me.TitleFld.Title = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.Title.Title@]"
        Me.TitleFld.Tooltip = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.Title.Tooltip@]"
        Me.TitleFld.Value = Nothing
        '
        'PrimaryAxisMinValueFld
        '
        Me.PrimaryAxisMinValueFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.PrimaryAxisMinValueFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.PrimaryAxisMinValueFld.Location = New System.Drawing.Point(0, 33)
        Me.PrimaryAxisMinValueFld.Name = "PrimaryAxisMinValueFld"
        Me.PrimaryAxisMinValueFld.Size = New System.Drawing.Size(502, 24)
        Me.PrimaryAxisMinValueFld.TabIndex = 1
        Me.PrimaryAxisMinValueFld.Title = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.PrimaryAxisMinValue.Title@]"
        Me.PrimaryAxisMinValueFld.Tooltip = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.PrimaryAxisMinValue.Tooltip@]"
        Me.PrimaryAxisMinValueFld.Value = Nothing
        '
        'PrimaryAxisMaxValueFld
        '
        Me.PrimaryAxisMaxValueFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.PrimaryAxisMaxValueFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.PrimaryAxisMaxValueFld.Location = New System.Drawing.Point(3, 63)
        Me.PrimaryAxisMaxValueFld.Name = "PrimaryAxisMaxValueFld"
        Me.PrimaryAxisMaxValueFld.Size = New System.Drawing.Size(502, 24)
        Me.PrimaryAxisMaxValueFld.TabIndex = 2
        Me.PrimaryAxisMaxValueFld.Title = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.PrimaryAxisMaxValue.Title@]"
        Me.PrimaryAxisMaxValueFld.Tooltip = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.PrimaryAxisMaxValue.Tooltip@]"
        Me.PrimaryAxisMaxValueFld.Value = Nothing
        '
        'PrimaryAxisLineColorFld
        '
        Me.PrimaryAxisLineColorFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.PrimaryAxisLineColorFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.PrimaryAxisLineColorFld.Location = New System.Drawing.Point(3, 93)
        Me.PrimaryAxisLineColorFld.Name = "PrimaryAxisLineColorFld"
        Me.PrimaryAxisLineColorFld.Size = New System.Drawing.Size(502, 24)
        Me.PrimaryAxisLineColorFld.TabIndex = 3
        Me.PrimaryAxisLineColorFld.Title = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.PrimaryAxisLineColor.Title@]"
        Me.PrimaryAxisLineColorFld.Tooltip = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.PrimaryAxisLineColor.Tooltip@]"
        Me.PrimaryAxisLineColorFld.Value = Nothing
        '
        'SecondaryAxisLineColorFld
        '
        Me.SecondaryAxisLineColorFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.SecondaryAxisLineColorFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.SecondaryAxisLineColorFld.Location = New System.Drawing.Point(3, 183)
        Me.SecondaryAxisLineColorFld.Name = "SecondaryAxisLineColorFld"
        Me.SecondaryAxisLineColorFld.Size = New System.Drawing.Size(502, 24)
        Me.SecondaryAxisLineColorFld.TabIndex = 6
        Me.SecondaryAxisLineColorFld.Title = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.SecondaryAxisLineColor.Title@]"
        Me.SecondaryAxisLineColorFld.Tooltip = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.SecondaryAxisLineColor.Tooltip@]"
        Me.SecondaryAxisLineColorFld.Value = Nothing
        '
        'SecondaryAxisMaxValueFld
        '
        Me.SecondaryAxisMaxValueFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.SecondaryAxisMaxValueFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.SecondaryAxisMaxValueFld.Location = New System.Drawing.Point(3, 153)
        Me.SecondaryAxisMaxValueFld.Name = "SecondaryAxisMaxValueFld"
        Me.SecondaryAxisMaxValueFld.Size = New System.Drawing.Size(502, 24)
        Me.SecondaryAxisMaxValueFld.TabIndex = 5
        Me.SecondaryAxisMaxValueFld.Title = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.SecondaryAxisMaxValue.Title@]"
        Me.SecondaryAxisMaxValueFld.Tooltip = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.SecondaryAxisMaxValue.Tooltip@]"
        Me.SecondaryAxisMaxValueFld.UseWaitCursor = True
        Me.SecondaryAxisMaxValueFld.Value = Nothing
        '
        'SecondaryAxisMinValueFld
        '
        Me.SecondaryAxisMinValueFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.SecondaryAxisMinValueFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.SecondaryAxisMinValueFld.Location = New System.Drawing.Point(0, 123)
        Me.SecondaryAxisMinValueFld.Name = "SecondaryAxisMinValueFld"
        Me.SecondaryAxisMinValueFld.Size = New System.Drawing.Size(502, 24)
        Me.SecondaryAxisMinValueFld.TabIndex = 4
        Me.SecondaryAxisMinValueFld.Title = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.SecondaryAxisMinValue.Title@]"
        Me.SecondaryAxisMinValueFld.Tooltip = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.SecondaryAxisMinValue.Tooltip@]"
        Me.SecondaryAxisMinValueFld.Value = Nothing
        '
        'SeriesLineColorsFld
        '
        Me.SeriesLineColorsFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.SeriesLineColorsFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.SeriesLineColorsFld.Location = New System.Drawing.Point(3, 213)
        Me.SeriesLineColorsFld.Name = "SeriesLineColorsFld"
        Me.SeriesLineColorsFld.Size = New System.Drawing.Size(502, 24)
        Me.SeriesLineColorsFld.TabIndex = 7
        Me.SeriesLineColorsFld.Title = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.SeriesLineColors.Title@]"
        Me.SeriesLineColorsFld.Tooltip = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.SeriesLineColors.Tooltip@]"
        Me.SeriesLineColorsFld.Value = Nothing
        '
        'SeriesFillColorsFld
        '
        Me.SeriesFillColorsFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.SeriesFillColorsFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.SeriesFillColorsFld.Location = New System.Drawing.Point(3, 243)
        Me.SeriesFillColorsFld.Name = "SeriesFillColorsFld"
        Me.SeriesFillColorsFld.Size = New System.Drawing.Size(502, 24)
        Me.SeriesFillColorsFld.TabIndex = 8
        Me.SeriesFillColorsFld.Title = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.SeriesFillColors.Title@]"
        Me.SeriesFillColorsFld.Tooltip = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.SeriesFillColors.Tooltip@]"
        Me.SeriesFillColorsFld.Value = Nothing
        '
        'TransformSecondColumnToSeriesFld
        '
        Me.TransformSecondColumnToSeriesFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.TransformSecondColumnToSeriesFld.Location = New System.Drawing.Point(3, 273)
        Me.TransformSecondColumnToSeriesFld.Name = "TransformSecondColumnToSeriesFld"
        Me.TransformSecondColumnToSeriesFld.Size = New System.Drawing.Size(496, 24)
        Me.TransformSecondColumnToSeriesFld.TabIndex = 9
        Me.TransformSecondColumnToSeriesFld.Title = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.TransformSecondColumnToSeries.T" &
    "itle@]"
        Me.TransformSecondColumnToSeriesFld.Tooltip = "[@Designer.Ui.MsoChartSettingsPropertyGridEditor.TransformSecondColumnToSeries.T" &
    "ooltip@]"
        Me.TransformSecondColumnToSeriesFld.Value = False
        '
        'MsoChartSettingsPropertyGridEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TransformSecondColumnToSeriesFld)
        Me.Controls.Add(Me.SeriesFillColorsFld)
        Me.Controls.Add(Me.SeriesLineColorsFld)
        Me.Controls.Add(Me.SecondaryAxisLineColorFld)
        Me.Controls.Add(Me.SecondaryAxisMaxValueFld)
        Me.Controls.Add(Me.SecondaryAxisMinValueFld)
        Me.Controls.Add(Me.PrimaryAxisLineColorFld)
        Me.Controls.Add(Me.PrimaryAxisMaxValueFld)
        Me.Controls.Add(Me.PrimaryAxisMinValueFld)
        Me.Controls.Add(Me.TitleFld)
        Me.Name = "MsoChartSettingsPropertyGridEditor"
        Me.Size = New System.Drawing.Size(502, 309)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TitleFld As ExpressionPropertyGridEditor
    Friend WithEvents PrimaryAxisMinValueFld As ExpressionPropertyGridEditor
    Friend WithEvents PrimaryAxisMaxValueFld As ExpressionPropertyGridEditor
    Friend WithEvents PrimaryAxisLineColorFld As ExpressionPropertyGridEditor
    Friend WithEvents SecondaryAxisLineColorFld As ExpressionPropertyGridEditor
    Friend WithEvents SecondaryAxisMaxValueFld As ExpressionPropertyGridEditor
    Friend WithEvents SecondaryAxisMinValueFld As ExpressionPropertyGridEditor
    Friend WithEvents SeriesLineColorsFld As ExpressionPropertyGridEditor
    Friend WithEvents SeriesFillColorsFld As ExpressionPropertyGridEditor
    Friend WithEvents TransformSecondColumnToSeriesFld As CheckboxPropertyGridEditor

End Class
End Namespace
