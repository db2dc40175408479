Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TextField
    Inherits QuabeTor.Designer.Ui.BaseControl

    'Control overrides dispose to clean up the component list.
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

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Control Designer
    ' It can be modified using the Control Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BackgroundPnl = New System.Windows.Forms.Panel()
        Me.ValueFld = New System.Windows.Forms.TextBox()
        Me.BackgroundPnl.SuspendLayout()
        Me.SuspendLayout()
        '
        'BackgroundPnl
        '
        Me.BackgroundPnl.BackColor = System.Drawing.Color.White
        Me.BackgroundPnl.Controls.Add(Me.ValueFld)
        Me.BackgroundPnl.Location = New System.Drawing.Point(1, 1)
        Me.BackgroundPnl.Name = "BackgroundPnl"
        Me.BackgroundPnl.Size = New System.Drawing.Size(200, 25)
        Me.BackgroundPnl.TabIndex = 1
        '
        'ValueFld
        '
        Me.ValueFld.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.ValueFld.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ValueFld.Location = New System.Drawing.Point(42, 2)
        Me.ValueFld.Name = "ValueFld"
        Me.ValueFld.Size = New System.Drawing.Size(100, 15)
        Me.ValueFld.TabIndex = 2
        '
        'TextField
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.Gainsboro
        Me.Controls.Add(Me.BackgroundPnl)
        Me.Name = "TextField"
        Me.Size = New System.Drawing.Size(332, 27)
        Me.BackgroundPnl.ResumeLayout(False)
        Me.BackgroundPnl.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BackgroundPnl As System.Windows.Forms.Panel
    Friend WithEvents ValueFld As System.Windows.Forms.TextBox

End Class
End Namespace
