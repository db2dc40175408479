Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class GdiPlusCanvas
    Inherits BaseControl

    'UserControl overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.VerticalSbr = New System.Windows.Forms.VScrollBar()
        Me.ContentPbx = New System.Windows.Forms.PictureBox()
        CType(Me.ContentPbx, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'VerticalSbr
        '
        Me.VerticalSbr.Dock = System.Windows.Forms.DockStyle.Right
        Me.VerticalSbr.Enabled = False
        Me.VerticalSbr.Location = New System.Drawing.Point(621, 0)
        Me.VerticalSbr.Name = "VerticalSbr"
        Me.VerticalSbr.Size = New System.Drawing.Size(17, 279)
        Me.VerticalSbr.TabIndex = 0
        '
        'ContentPbx
        '
        Me.ContentPbx.BackColor = System.Drawing.Color.White
        Me.ContentPbx.Location = New System.Drawing.Point(63, 55)
        Me.ContentPbx.Name = "ContentPbx"
        Me.ContentPbx.Size = New System.Drawing.Size(100, 50)
        Me.ContentPbx.TabIndex = 1
        Me.ContentPbx.TabStop = False
        '
        'GdiPlusCanvas
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ContentPbx)
        Me.Controls.Add(Me.VerticalSbr)
        Me.Name = "GdiPlusCanvas"
        Me.Size = New System.Drawing.Size(638, 279)
        CType(Me.ContentPbx, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents VerticalSbr As VScrollBar
    Friend WithEvents ContentPbx As PictureBox
End Class
End Namespace
