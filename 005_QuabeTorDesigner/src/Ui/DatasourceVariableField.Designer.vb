Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DatasourceVariableField
    Inherits BaseControl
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
        Me.ValueCvs = New QuabeTor.Designer.Ui.Canvas
        Me.EditLbl = New System.Windows.Forms.Label
        Me.BackgroundPnl = New System.Windows.Forms.Panel
        Me.BackgroundPnl.SuspendLayout()
        Me.SuspendLayout()
        '
        'ValueCvs
        '
        Me.ValueCvs.BackColor = System.Drawing.Color.White
        Me.ValueCvs.Location = New System.Drawing.Point(3, 3)
        Me.ValueCvs.Name = "ValueCvs"
        Me.ValueCvs.Size = New System.Drawing.Size(108, 22)
        Me.ValueCvs.TabIndex = 0
        '
        'EditLbl
        '
        Me.EditLbl.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.EditLbl.Image = My.Resources.Image_Browse_CCC
        Me.EditLbl.Location = New System.Drawing.Point(133, 2)
        Me.EditLbl.Name = "EditLbl"
        Me.EditLbl.Size = New System.Drawing.Size(27, 23)
        Me.EditLbl.TabIndex = 4
        '
        'BackgroundPnl
        '
        Me.BackgroundPnl.BackColor = System.Drawing.Color.White
        Me.BackgroundPnl.Controls.Add(Me.EditLbl)
        Me.BackgroundPnl.Controls.Add(Me.ValueCvs)
        Me.BackgroundPnl.Location = New System.Drawing.Point(3, 3)
        Me.BackgroundPnl.Name = "BackgroundPnl"
        Me.BackgroundPnl.Size = New System.Drawing.Size(200, 30)
        Me.BackgroundPnl.TabIndex = 5
        '
        'DatasourceVariableField
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.Gainsboro
        Me.Controls.Add(Me.BackgroundPnl)
        Me.Name = "DatasourceVariableField"
        Me.Size = New System.Drawing.Size(213, 33)
        Me.BackgroundPnl.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ValueCvs As Canvas
    Friend WithEvents EditLbl As System.Windows.Forms.Label
    Friend WithEvents BackgroundPnl As System.Windows.Forms.Panel

End Class
End Namespace
