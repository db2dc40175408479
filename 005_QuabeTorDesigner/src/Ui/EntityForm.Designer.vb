Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EntityForm
    Inherits QuabeTor.Designer.Ui.BaseForm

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
        Me.OkayBtn = New System.Windows.Forms.Button()
        Me.CancelBtn = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'OkayBtn
        '
        Me.OkayBtn.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OkayBtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.OkayBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Okay_016
        Me.OkayBtn.Location = New System.Drawing.Point(726, 412)
        Me.OkayBtn.Name = "OkayBtn"
        Me.OkayBtn.Size = New System.Drawing.Size(28, 26)
        Me.OkayBtn.TabIndex = 1000
        Me.OkayBtn.UseVisualStyleBackColor = True
        '
        'CancelBtn
        '
        Me.CancelBtn.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CancelBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Cancel_016
        Me.CancelBtn.Location = New System.Drawing.Point(760, 412)
        Me.CancelBtn.Name = "CancelBtn"
        Me.CancelBtn.Size = New System.Drawing.Size(28, 26)
        Me.CancelBtn.TabIndex = 1001
        Me.CancelBtn.UseVisualStyleBackColor = True
        '
        'EntityForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.OkayBtn)
        Me.Controls.Add(Me.CancelBtn)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "EntityForm"
        Me.Text = "EntityForm"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents OkayBtn As System.Windows.Forms.Button
    Friend WithEvents CancelBtn As System.Windows.Forms.Button
End Class
End Namespace
