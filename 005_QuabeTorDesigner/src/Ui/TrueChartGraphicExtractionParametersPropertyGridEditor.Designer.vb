Namespace Ui

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TrueChartGraphicExtractionParametersPropertyGridEditor
    Inherits StackedPropertyGridEditor

    'Dispose overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SubChartIdFld = New QuabeTor.Designer.Ui.TextPropertyGridEditor()
        Me.ExtractionModeFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.CustomGridFld = New QuabeTor.Designer.Ui.TrueChartGraphicCustomGridPropertyGridEditor()
        Me.SuspendLayout()
        '
        'SubChartIdFld
        '
        Me.SubChartIdFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.SubChartIdFld.Location = New System.Drawing.Point(3, 66)
        Me.SubChartIdFld.Name = "SubChartIdFld"
        Me.SubChartIdFld.Size = New System.Drawing.Size(472, 23)
        Me.SubChartIdFld.TabIndex = 1
        Me.SubChartIdFld.Title = "[@Designer.Ui.TrueChartGraphicExtractionParametersPropertyGridEditor.SubChartId.Title@]"
        Me.SubChartIdFld.Tooltip = "[@Designer.Ui.TrueChartGraphicExtractionParametersPropertyGridEditor.SubChartId.Tooltip@]"
        Me.SubChartIdFld.Value = ""
        '
        'ExtractionModeFld
        '
        Me.ExtractionModeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ExtractionModeFld.Location = New System.Drawing.Point(3, 12)
        Me.ExtractionModeFld.Name = "ExtractionModeFld"
        Me.ExtractionModeFld.Size = New System.Drawing.Size(496, 20)
        Me.ExtractionModeFld.TabIndex = 0
        Me.ExtractionModeFld.Title = "[@Designer.Ui.TrueChartGraphicExtractionParametersPropertyGridEditor.ExtractionMode.Title@]"
        Me.ExtractionModeFld.Tooltip = "[@Designer.Ui.TrueChartGraphicExtractionParametersPropertyGridEditor.ExtractionMode.Tooltip@]"
        '
        'CustomGridFld
        '
        Me.CustomGridFld.Location = New System.Drawing.Point(3, 95)
        Me.CustomGridFld.Name = "CustomGridFld"
        Me.CustomGridFld.Size = New System.Drawing.Size(496, 241)
        Me.CustomGridFld.TabIndex = 2
        '
        'TrueChartGraphicExtractionParametersPropertyGridEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.CustomGridFld)
        Me.Controls.Add(Me.ExtractionModeFld)
        Me.Controls.Add(Me.SubChartIdFld)
        Me.Name = "TrueChartGraphicExtractionParametersPropertyGridEditor"
        Me.Size = New System.Drawing.Size(502, 357)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents SubChartIdFld As TextPropertyGridEditor
    Friend WithEvents ExtractionModeFld As DropDownPropertyGridEditor
    Friend WithEvents CustomGridFld As TrueChartGraphicCustomGridPropertyGridEditor

End Class

End Namespace
