<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SplashForm
    Inherits BaseForm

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
        Me.MessageLabel = New System.Windows.Forms.Label()
        Me.LogoPictureBox = New System.Windows.Forms.PictureBox()
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MessageLabel
        '
        Me.MessageLabel.Font = New System.Drawing.Font(ResourceStrings.GetEntry(26220), NumericConstants.wv(0), CType(NumericConstants.wt(1), System.Drawing.FontStyle), CType(NumericConstants.wt(10), System.Drawing.GraphicsUnit), CType(NumericConstants.wt(0), Byte))
        Me.MessageLabel.Location = New System.Drawing.Point(NumericConstants.wt(24), NumericConstants.wt(36))
        Me.MessageLabel.Name = ResourceStrings.GetEntry(26213)
        Me.MessageLabel.Size = New System.Drawing.Size(NumericConstants.wt(26), NumericConstants.wt(37))
        Me.MessageLabel.TabIndex = NumericConstants.wt(12)
        Me.MessageLabel.Text = ResourceStrings.GetEntry(26235)
        Me.MessageLabel.TextAlign = CType(NumericConstants.wt(8), System.Drawing.ContentAlignment)
        '
        'LogoPictureBox
        '
        Me.LogoPictureBox.Image = My.Resources.aaw
        Me.LogoPictureBox.Location = New System.Drawing.Point(NumericConstants.wt(28), NumericConstants.wt(38))
        Me.LogoPictureBox.Name = ResourceStrings.GetEntry(26502)
        Me.LogoPictureBox.Size = New System.Drawing.Size(NumericConstants.wt(30), NumericConstants.wt(30))
        Me.LogoPictureBox.SizeMode = CType(NumericConstants.wt(5), System.Windows.Forms.PictureBoxSizeMode)
        Me.LogoPictureBox.TabIndex = NumericConstants.wt(10)
        Me.LogoPictureBox.TabStop = CBool(NumericConstants.wt(0))
        '
        'SplashForm
        '
        Me.AutoScaleMode = CType(NumericConstants.wt(0), System.Windows.Forms.AutoScaleMode)
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.MessageLabel)
        Me.Controls.Add(Me.LogoPictureBox)
        Me.Font = New System.Drawing.Font(ResourceStrings.GetEntry(26523), NumericConstants.wv(1), CType(NumericConstants.wt(1), System.Drawing.FontStyle), CType(NumericConstants.wt(10), System.Drawing.GraphicsUnit), CType(NumericConstants.wt(0), Byte))
        Me.Name = ResourceStrings.GetEntry(26537)
        Me.Padding = New System.Windows.Forms.Padding(NumericConstants.wt(31))
        Me.Size = New System.Drawing.Size(NumericConstants.wt(32), NumericConstants.wt(33))
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(CBool(NumericConstants.wt(0)))
        Me.PerformLayout()

    End Sub

    Friend WithEvents MessageLabel As Label
    Friend WithEvents LogoPictureBox As PictureBox
End Class
