Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MicrosoftOfficeTemplateContentEditor
    Inherits ContentEditor

    'Form overrides dispose to clean up the component list.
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
        Me.PreloaderLbl = New System.Windows.Forms.Label()
        Me.MsExcelEdt = New QuabeTor.Designer.Ui.MsExcelEditor()
        Me.MsWordEdt = New QuabeTor.Designer.Ui.MsWordEditor()
        Me.MsPowerPointEdt = New QuabeTor.Designer.Ui.MsPowerPointEditor()
        Me.SuspendLayout()
        '
        'PreloaderLbl
        '
        Me.PreloaderLbl.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PreloaderLbl.Location = New System.Drawing.Point(78, 99)
        Me.PreloaderLbl.Name = "PreloaderLbl"
        Me.PreloaderLbl.Size = New System.Drawing.Size(275, 15)
        Me.PreloaderLbl.TabIndex = 16
        Me.PreloaderLbl.Text = "Please select an object whose properties to display."
        Me.PreloaderLbl.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'MsExcelEdt
        '
        Me.MsExcelEdt.Location = New System.Drawing.Point(16, 205)
        Me.MsExcelEdt.Name = "MsExcelEdt"
        Me.MsExcelEdt.Size = New System.Drawing.Size(150, 150)
        Me.MsExcelEdt.TabIndex = 17
        Me.MsExcelEdt.Visible = False
        '
        'MsWordEdt
        '
        Me.MsWordEdt.Location = New System.Drawing.Point(263, 259)
        Me.MsWordEdt.Name = "MsWordEdt"
        Me.MsWordEdt.Size = New System.Drawing.Size(150, 150)
        Me.MsWordEdt.TabIndex = 18
        Me.MsWordEdt.Visible = False
        '
        'MsPowerPointEdt
        '
        Me.MsPowerPointEdt.Location = New System.Drawing.Point(568, 252)
        Me.MsPowerPointEdt.Name = "MsPowerPointEdt"
        Me.MsPowerPointEdt.Size = New System.Drawing.Size(150, 150)
        Me.MsPowerPointEdt.TabIndex = 19
        Me.MsPowerPointEdt.Visible = False
        '
        'MicrosoftOfficeTemplateContentEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.MsPowerPointEdt)
        Me.Controls.Add(Me.MsWordEdt)
        Me.Controls.Add(Me.MsExcelEdt)
        Me.Controls.Add(Me.PreloaderLbl)
        Me.Name = "MicrosoftOfficeTemplateContentEditor"
        Me.Size = New System.Drawing.Size(929, 457)
        Me.Controls.SetChildIndex(Me.PreloaderLbl, 0)
        Me.Controls.SetChildIndex(Me.MsExcelEdt, 0)
        Me.Controls.SetChildIndex(Me.MsWordEdt, 0)
        Me.Controls.SetChildIndex(Me.MsPowerPointEdt, 0)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PreloaderLbl As Label
    Friend WithEvents MsExcelEdt As MsExcelEditor
    Friend WithEvents MsWordEdt As MsWordEditor
    Friend WithEvents MsPowerPointEdt As MsPowerPointEditor
End Class
End Namespace
