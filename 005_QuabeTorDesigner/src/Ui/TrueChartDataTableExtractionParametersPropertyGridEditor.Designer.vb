Namespace Ui

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TrueChartDataTableExtractionParametersPropertyGridEditor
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
        Me.SuspendLayout()
        '
        'SubChartIdFld
        '
        Me.SubChartIdFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.SubChartIdFld.Location = New System.Drawing.Point(15, 3)
        Me.SubChartIdFld.Name = "SubChartIdFld"
        Me.SubChartIdFld.Size = New System.Drawing.Size(472, 23)
        Me.SubChartIdFld.TabIndex = 0
        Me.SubChartIdFld.Title = "[@Designer.Ui.TrueChartDataTableExtractionParametersPropertyGridEditor.SubChartId.Title@]"
        Me.SubChartIdFld.Tooltip = "[@Designer.Ui.TrueChartDataTableExtractionParametersPropertyGridEditor.SubChartId.Tooltip@]"
        Me.SubChartIdFld.Value = ""
        '
        'TrueChartDataTableExtractionParametersPropertyGridEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.SubChartIdFld)
        Me.Name = "TrueChartDataTableExtractionParametersPropertyGridEditor"
        Me.Size = New System.Drawing.Size(502, 50)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents SubChartIdFld As TextPropertyGridEditor

End Class

End Namespace
