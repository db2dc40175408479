Namespace Ui
Partial Class NumberField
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
        Me.BackgroundPnl = New System.Windows.Forms.Panel()
        Me.IncreaseLbl = New System.Windows.Forms.Label()
        Me.ValueFld = New System.Windows.Forms.TextBox()
        Me.DecreaseLbl = New System.Windows.Forms.Label()
        Me.BackgroundPnl.SuspendLayout()
        Me.SuspendLayout()
        '
        'BackgroundPnl
        '
        Me.BackgroundPnl.BackColor = System.Drawing.Color.White
        Me.BackgroundPnl.Controls.Add(Me.DecreaseLbl)
        Me.BackgroundPnl.Controls.Add(Me.IncreaseLbl)
        Me.BackgroundPnl.Controls.Add(Me.ValueFld)
        Me.BackgroundPnl.Location = New System.Drawing.Point(1, 1)
        Me.BackgroundPnl.Name = "BackgroundPnl"
        Me.BackgroundPnl.Size = New System.Drawing.Size(200, 25)
        Me.BackgroundPnl.TabIndex = 1
        Me.BackgroundPnl.Tag = "0"
        '
        'IncreaseLbl
        '
        Me.IncreaseLbl.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.IncreaseLbl.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ArrowUp_CCC
        Me.IncreaseLbl.Location = New System.Drawing.Point(87, 1)
        Me.IncreaseLbl.Name = "IncreaseLbl"
        Me.IncreaseLbl.Size = New System.Drawing.Size(27, 23)
        Me.IncreaseLbl.TabIndex = 3
        '
        'ValueFld
        '
        Me.ValueFld.BackColor = System.Drawing.Color.White
        Me.ValueFld.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.ValueFld.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ValueFld.Location = New System.Drawing.Point(42, 2)
        Me.ValueFld.Name = "ValueFld"
        Me.ValueFld.ReadOnly = True
        Me.ValueFld.Size = New System.Drawing.Size(100, 15)
        Me.ValueFld.TabIndex = 2
        Me.ValueFld.Text = "0"
        Me.ValueFld.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'DecreaseLbl
        '
        Me.DecreaseLbl.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.DecreaseLbl.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ArrowDown_CCC
        Me.DecreaseLbl.Location = New System.Drawing.Point(120, 3)
        Me.DecreaseLbl.Name = "DecreaseLbl"
        Me.DecreaseLbl.Size = New System.Drawing.Size(27, 23)
        Me.DecreaseLbl.TabIndex = 4
        '
        'NumberField
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.Gainsboro
        Me.Controls.Add(Me.BackgroundPnl)
        Me.Name = "NumberField"
        Me.Size = New System.Drawing.Size(332, 27)
        Me.BackgroundPnl.ResumeLayout(False)
        Me.BackgroundPnl.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BackgroundPnl As System.Windows.Forms.Panel
    Friend WithEvents ValueFld As System.Windows.Forms.TextBox
    Friend WithEvents IncreaseLbl As System.Windows.Forms.Label
    Friend WithEvents DecreaseLbl As System.Windows.Forms.Label
End Class
End Namespace
