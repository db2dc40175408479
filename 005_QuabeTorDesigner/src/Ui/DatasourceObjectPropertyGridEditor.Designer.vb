Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DatasourceObjectPropertyGridEditor
    Inherits InputFieldPropertyGridEditor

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
        Me.TextFld = New System.Windows.Forms.TextBox()
        Me.EditLbl = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'TextFld
        '
        Me.TextFld.BackColor = System.Drawing.Color.White
        Me.TextFld.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextFld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextFld.Location = New System.Drawing.Point(15, 4)
        Me.TextFld.Name = "TextFld"
        Me.TextFld.ReadOnly = True
        Me.TextFld.Size = New System.Drawing.Size(250, 16)
        Me.TextFld.TabIndex = 2
        '
        'EditLbl
        '
        Me.EditLbl.BackColor = System.Drawing.SystemColors.Control
        Me.EditLbl.Image = My.Resources.Resources.Image_Browse_CCC
        Me.EditLbl.Location = New System.Drawing.Point(337, 2)
        Me.EditLbl.Name = "EditLbl"
        Me.EditLbl.Size = New System.Drawing.Size(16, 21)
        Me.EditLbl.TabIndex = 3
        Me.EditLbl.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'DatasourceObjectPropertyGridEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.EditLbl)
        Me.Controls.Add(Me.TextFld)
        Me.Name = "DatasourceObjectPropertyGridEditor"
        Me.Controls.SetChildIndex(Me.TextFld, 0)
        Me.Controls.SetChildIndex(Me.EditLbl, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TextFld As TextBox
    Friend WithEvents EditLbl As Label
End Class
End Namespace
