Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class XmlReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Inherits StackedPropertyGridEditor

    'UserControl overrides dispose to clean up the component list.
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
        Me.ExclusionBehaviorFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.ReplacementTextFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.SuspendLayout()
        '
        'ExclusionBehaviorFld
        '
        Me.ExclusionBehaviorFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ExclusionBehaviorFld.Location = New System.Drawing.Point(0, 3)
        Me.ExclusionBehaviorFld.Name = "ExclusionBehaviorFld"
        Me.ExclusionBehaviorFld.Size = New System.Drawing.Size(460, 24)
        Me.ExclusionBehaviorFld.TabIndex = 0
        Me.ExclusionBehaviorFld.Title = "[@Designer.Ui.XmlReportVisualizationReportElementExclusionSettingsPropertyGridEdi" &
    "tor.ExclusionBehavior.Title@]"
        Me.ExclusionBehaviorFld.Tooltip = "[@Designer.Ui.XmlReportVisualizationReportElementExclusionSettingsPropertyGridEdi" &
    "tor.ExclusionBehavior.Tooltip@]"
        '
        'ReplacementTextFld
        '
        Me.ReplacementTextFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ReplacementTextFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.ReplacementTextFld.Location = New System.Drawing.Point(0, 33)
        Me.ReplacementTextFld.Name = "ReplacementTextFld"
        Me.ReplacementTextFld.Size = New System.Drawing.Size(460, 22)
        Me.ReplacementTextFld.TabIndex = 1
        Me.ReplacementTextFld.Title = "[@Designer.Ui.XmlReportVisualizationReportElementExclusionSettingsPropertyGridEdi" &
    "tor.ReplacementText.Title@]"
        Me.ReplacementTextFld.Tooltip = "[@Designer.Ui.XmlReportVisualizationReportElementExclusionSettingsPropertyGridEdi" &
    "tor.ReplacementText.Tooltip@]"
        Me.ReplacementTextFld.Value = Nothing
        '
        'XmlReportVisualizationReportElementExclusionSettingsPropertyGridEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.ReplacementTextFld)
        Me.Controls.Add(Me.ExclusionBehaviorFld)
        Me.Name = "XmlReportVisualizationReportElementExclusionSettingsPropertyGridEditor"
        Me.Size = New System.Drawing.Size(502, 63)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ExclusionBehaviorFld As DropDownPropertyGridEditor
    Friend WithEvents ReplacementTextFld As ExpressionPropertyGridEditor
End Class
End Namespace
