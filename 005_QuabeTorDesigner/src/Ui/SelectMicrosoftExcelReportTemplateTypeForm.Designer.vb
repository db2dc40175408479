Imports System.Runtime.CompilerServices
Namespace Ui
    Partial Class SelectMicrosoftExcelReportTemplateTypeForm
        Inherits BaseForm

        'Form overrides dispose to clean up the component list.
        <DebuggerNonUserCode()>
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
        <DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SelectMicrosoftExcelReportTemplateTypeForm))
            Me.TemplateTypeLbl = New System.Windows.Forms.Label()
            Me.TemplateTypeFld = New QuabeTor.Designer.Ui.DropDownField()
            Me.OkayBtn = New System.Windows.Forms.Button()
            Me.CancelBtn = New System.Windows.Forms.Button()
            Me.SuspendLayout()
            '
            'TemplateTypeLbl
            '
            Me.TemplateTypeLbl.AutoSize = True
            Me.TemplateTypeLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.TemplateTypeLbl.Location = New System.Drawing.Point(22, 12)
            Me.TemplateTypeLbl.Name = "TemplateTypeLbl"
            Me.TemplateTypeLbl.Size = New System.Drawing.Size(74, 17)
            Me.TemplateTypeLbl.TabIndex = 10010
            Me.TemplateTypeLbl.Text = "Datasource"
            '
            'TemplateTypeFld
            '
            Me.TemplateTypeFld.BackColor = System.Drawing.Color.Gainsboro
            Me.TemplateTypeFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.TemplateTypeFld.Location = New System.Drawing.Point(120, 12)
            Me.TemplateTypeFld.Name = "TemplateTypeFld"
            Me.TemplateTypeFld.Size = New System.Drawing.Size(341, 27)
            Me.TemplateTypeFld.TabIndex = 0
            '
            'OkayBtn
            '
            Me.OkayBtn.Anchor = System.Windows.Forms.AnchorStyles.None
            Me.OkayBtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
            Me.OkayBtn.Image = My.Resources.Resources.Image_Okay_016
            Me.OkayBtn.Location = New System.Drawing.Point(205, 79)
            Me.OkayBtn.Name = "OkayBtn"
            Me.OkayBtn.Size = New System.Drawing.Size(28, 26)
            Me.OkayBtn.TabIndex = 10011
            Me.OkayBtn.UseVisualStyleBackColor = True
            '
            'CancelBtn
            '
            Me.CancelBtn.Anchor = System.Windows.Forms.AnchorStyles.None
            Me.CancelBtn.Image = My.Resources.Resources.Image_Cancel_016
            Me.CancelBtn.Location = New System.Drawing.Point(239, 79)
            Me.CancelBtn.Name = "CancelBtn"
            Me.CancelBtn.Size = New System.Drawing.Size(28, 26)
            Me.CancelBtn.TabIndex = 10012
            Me.CancelBtn.UseVisualStyleBackColor = True
            '
            'SelectMicrosoftExcelReportTemplateTypeForm
            '
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
            Me.ClientSize = New System.Drawing.Size(473, 185)
            Me.Controls.Add(Me.OkayBtn)
            Me.Controls.Add(Me.CancelBtn)
            Me.Controls.Add(Me.TemplateTypeFld)
            Me.Controls.Add(Me.TemplateTypeLbl)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
            Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
            Me.Name = "SelectMicrosoftExcelReportTemplateTypeForm"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = "ReloadDatasourceActionForm"
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub

        Friend WithEvents TemplateTypeLbl As Label
        Friend WithEvents TemplateTypeFld As DropDownField
        Friend WithEvents OkayBtn As Button
        Friend WithEvents CancelBtn As Button
    End Class
End Namespace
