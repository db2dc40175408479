Namespace Ui

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ClickDatasourceButtonActionForm
    Inherits EntityForm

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ClickDatasourceButtonActionForm))
        Me.ButtonLbl = New System.Windows.Forms.Label()
        Me.ButtonFld = New QuabeTor.Designer.Ui.DatasourceObjectField()
        Me.SuspendLayout()
        '
        'ButtonLbl
        '
        Me.ButtonLbl.AutoSize = True
        Me.ButtonLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonLbl.Location = New System.Drawing.Point(21, 26)
        Me.ButtonLbl.Name = "ButtonLbl"
        Me.ButtonLbl.Size = New System.Drawing.Size(74, 17)
        Me.ButtonLbl.TabIndex = 10007
        Me.ButtonLbl.Text = "Datasource"
        '
        'ButtonFld
        '
        Me.ButtonFld.BackColor = System.Drawing.Color.Gainsboro
        Me.ButtonFld.Location = New System.Drawing.Point(150, 26)
        Me.ButtonFld.Name = "ButtonFld"
        Me.ButtonFld.Size = New System.Drawing.Size(341, 27)
        Me.ButtonFld.TabIndex = 10010
        '
        'ClickDatasourceButtonActionForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(965, 428)
        Me.Controls.Add(Me.ButtonFld)
        Me.Controls.Add(Me.ButtonLbl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ClickDatasourceButtonActionForm"
        Me.Text = "ClickDatasourceButtonActionForm"
        Me.Controls.SetChildIndex(Me.ButtonLbl, 0)
        Me.Controls.SetChildIndex(Me.ButtonFld, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ButtonLbl As System.Windows.Forms.Label
    Friend WithEvents ButtonFld As QuabeTor.Designer.Ui.DatasourceObjectField
End Class

End Namespace
