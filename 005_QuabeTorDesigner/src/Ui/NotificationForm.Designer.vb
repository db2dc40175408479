Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class NotificationForm
    Inherits Ui.BaseForm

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(NotificationForm))
        Me.ContentPnl = New System.Windows.Forms.Panel()
        Me.StackTraceFld = New System.Windows.Forms.TextBox()
        Me.StackTraceLbl = New System.Windows.Forms.Label()
        Me.AdditionalInformationFld = New System.Windows.Forms.TextBox()
        Me.AdditionalInformationLbl = New System.Windows.Forms.Label()
        Me.ImagePbx = New System.Windows.Forms.PictureBox()
        Me.CloseBtn = New System.Windows.Forms.Button()
        Me.ContentPnl.SuspendLayout()
        CType(Me.ImagePbx, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ContentPnl
        '
        Me.ContentPnl.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.ContentPnl.BackColor = System.Drawing.SystemColors.Window
        Me.ContentPnl.Controls.Add(Me.StackTraceFld)
        Me.ContentPnl.Controls.Add(Me.StackTraceLbl)
        Me.ContentPnl.Controls.Add(Me.AdditionalInformationFld)
        Me.ContentPnl.Controls.Add(Me.AdditionalInformationLbl)
        Me.ContentPnl.Controls.Add(Me.ImagePbx)
        Me.ContentPnl.Location = New System.Drawing.Point(1, 5)
        Me.ContentPnl.Name = "ContentPnl"
        Me.ContentPnl.Size = New System.Drawing.Size(546, 543)
        Me.ContentPnl.TabIndex = 2
        '
        'StackTraceFld
        '
        Me.StackTraceFld.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.StackTraceFld.Location = New System.Drawing.Point(22, 300)
        Me.StackTraceFld.Multiline = True
        Me.StackTraceFld.Name = "StackTraceFld"
        Me.StackTraceFld.ReadOnly = True
        Me.StackTraceFld.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.StackTraceFld.Size = New System.Drawing.Size(511, 131)
        Me.StackTraceFld.TabIndex = 4
        Me.StackTraceFld.WordWrap = False
        '
        'StackTraceLbl
        '
        Me.StackTraceLbl.AutoSize = True
        Me.StackTraceLbl.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.StackTraceLbl.Location = New System.Drawing.Point(19, 281)
        Me.StackTraceLbl.Name = "StackTraceLbl"
        Me.StackTraceLbl.Size = New System.Drawing.Size(85, 15)
        Me.StackTraceLbl.TabIndex = 3
        Me.StackTraceLbl.Text = "STACK TRACE:"
        '
        'AdditionalInformationFld
        '
        Me.AdditionalInformationFld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AdditionalInformationFld.Location = New System.Drawing.Point(22, 172)
        Me.AdditionalInformationFld.Multiline = True
        Me.AdditionalInformationFld.Name = "AdditionalInformationFld"
        Me.AdditionalInformationFld.ReadOnly = True
        Me.AdditionalInformationFld.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.AdditionalInformationFld.Size = New System.Drawing.Size(511, 96)
        Me.AdditionalInformationFld.TabIndex = 2
        '
        'AdditionalInformationLbl
        '
        Me.AdditionalInformationLbl.AutoSize = True
        Me.AdditionalInformationLbl.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AdditionalInformationLbl.Location = New System.Drawing.Point(19, 67)
        Me.AdditionalInformationLbl.Name = "AdditionalInformationLbl"
        Me.AdditionalInformationLbl.Size = New System.Drawing.Size(169, 15)
        Me.AdditionalInformationLbl.TabIndex = 1
        Me.AdditionalInformationLbl.Text = "ADDITIONAL INFORMATION:"
        '
        'ImagePbx
        '
        Me.ImagePbx.Location = New System.Drawing.Point(22, 22)
        Me.ImagePbx.Name = "ImagePbx"
        Me.ImagePbx.Size = New System.Drawing.Size(30, 30)
        Me.ImagePbx.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.ImagePbx.TabIndex = 0
        Me.ImagePbx.TabStop = False
        '
        'CloseBtn
        '
        Me.CloseBtn.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CloseBtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.CloseBtn.Image = My.Resources.Resources.Image_Okay_016
        Me.CloseBtn.Location = New System.Drawing.Point(519, 554)
        Me.CloseBtn.Name = "CloseBtn"
        Me.CloseBtn.Size = New System.Drawing.Size(28, 26)
        Me.CloseBtn.TabIndex = 1001
        Me.CloseBtn.UseVisualStyleBackColor = True
        '
        'NotificationForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 585)
        Me.Controls.Add(Me.CloseBtn)
        Me.Controls.Add(Me.ContentPnl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "NotificationForm"
        Me.Text = "NotificationForm"
        Me.ContentPnl.ResumeLayout(False)
        Me.ContentPnl.PerformLayout()
        CType(Me.ImagePbx, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ContentPnl As System.Windows.Forms.Panel
    Friend WithEvents StackTraceFld As System.Windows.Forms.TextBox
    Friend WithEvents StackTraceLbl As System.Windows.Forms.Label
    Friend WithEvents AdditionalInformationFld As System.Windows.Forms.TextBox
    Friend WithEvents AdditionalInformationLbl As System.Windows.Forms.Label
    Friend WithEvents ImagePbx As System.Windows.Forms.PictureBox
    Friend WithEvents CloseBtn As System.Windows.Forms.Button

End Class
End Namespace
