Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DropDownPropertyGridEditor
    Inherits QuabeTor.Designer.Ui.InputFieldPropertyGridEditor

    'Form overrides dispose to clean up the component list.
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
        Me.DropDownFld = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'DropDownFld
        '
        Me.DropDownFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DropDownFld.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.DropDownFld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DropDownFld.FormattingEnabled = True
        Me.DropDownFld.Location = New System.Drawing.Point(255, 14)
        Me.DropDownFld.Name = "DropDownFld"
        Me.DropDownFld.Size = New System.Drawing.Size(121, 23)
        Me.DropDownFld.TabIndex = 0
        '
        'DropDownPropertyGridEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.DropDownFld)
        Me.Name = "DropDownPropertyGridEditor"
        Me.Size = New System.Drawing.Size(460, 103)
        Me.Controls.SetChildIndex(Me.DropDownFld, 0)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents DropDownFld As ComboBox

End Class
End Namespace
