Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SplashForm
    Inherits BaseForm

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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SplashForm))
        Me.LogoPbx = New System.Windows.Forms.PictureBox()
        Me.ProductLbl = New System.Windows.Forms.Label()
        Me.TitleLbl = New System.Windows.Forms.Label()
        Me.PreloaderLbl = New System.Windows.Forms.Label()
        Me.PreloaderTmr = New System.Windows.Forms.Timer(Me.components)
        CType(Me.LogoPbx, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LogoPbx
        '
        Me.LogoPbx.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Logo_064
        Me.LogoPbx.Location = New System.Drawing.Point(190, 38)
        Me.LogoPbx.Name = "LogoPbx"
        Me.LogoPbx.Size = New System.Drawing.Size(40, 40)
        Me.LogoPbx.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.LogoPbx.TabIndex = 0
        Me.LogoPbx.TabStop = False
        '
        'ProductLbl
        '
        Me.ProductLbl.AutoSize = True
        Me.ProductLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ProductLbl.ForeColor = System.Drawing.Color.White
        Me.ProductLbl.Location = New System.Drawing.Point(163, 91)
        Me.ProductLbl.Name = "ProductLbl"
        Me.ProductLbl.Size = New System.Drawing.Size(98, 17)
        Me.ProductLbl.TabIndex = 1
        Me.ProductLbl.Text = "Mail && Deploy"
        '
        'TitleLbl
        '
        Me.TitleLbl.AutoSize = True
        Me.TitleLbl.Font = New System.Drawing.Font("Segoe UI", 35.0!)
        Me.TitleLbl.ForeColor = System.Drawing.Color.White
        Me.TitleLbl.Location = New System.Drawing.Point(37, 108)
        Me.TitleLbl.Name = "TitleLbl"
        Me.TitleLbl.Size = New System.Drawing.Size(365, 62)
        Me.TitleLbl.TabIndex = 2
        Me.TitleLbl.Text = "Report Designer"
        '
        'PreloaderLbl
        '
        Me.PreloaderLbl.AutoSize = True
        Me.PreloaderLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PreloaderLbl.ForeColor = System.Drawing.Color.White
        Me.PreloaderLbl.Location = New System.Drawing.Point(12, 214)
        Me.PreloaderLbl.Name = "PreloaderLbl"
        Me.PreloaderLbl.Size = New System.Drawing.Size(59, 17)
        Me.PreloaderLbl.TabIndex = 3
        Me.PreloaderLbl.Text = "Starting.."
        '
        'PreloaderTmr
        '
        Me.PreloaderTmr.Interval = 500
        '
        'SplashForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(13, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(440, 240)
        Me.Controls.Add(Me.PreloaderLbl)
        Me.Controls.Add(Me.TitleLbl)
        Me.Controls.Add(Me.ProductLbl)
        Me.Controls.Add(Me.LogoPbx)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "SplashForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        CType(Me.LogoPbx, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LogoPbx As PictureBox
    Friend WithEvents ProductLbl As Label
    Friend WithEvents TitleLbl As Label
    Friend WithEvents PreloaderLbl As Label
    Friend WithEvents PreloaderTmr As Timer
End Class
End Namespace
