Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ReportPreviewForm
    Inherits BaseForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(ReportPreviewForm))
        Me.LogVwr = New QuabeTor.Designer.Ui.LogViewer()
        Me.PreloaderPbx = New System.Windows.Forms.PictureBox()
        Me.AbortExecutionLnk = New System.Windows.Forms.LinkLabel()
        Me.RefreshTmr = New System.Windows.Forms.Timer(Me.components)
        Me.CloseBtn = New System.Windows.Forms.Button()
        CType(Me.PreloaderPbx, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LogVwr
        '
        Me.LogVwr.AutoScroll = True
        Me.LogVwr.BackColor = System.Drawing.Color.White
        Me.LogVwr.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.LogVwr.Location = New System.Drawing.Point(23, 94)
        Me.LogVwr.Name = "LogVwr"
        Me.LogVwr.Size = New System.Drawing.Size(751, 256)
        Me.LogVwr.TabIndex = 0
        '
        'PreloaderPbx
        '
        Me.PreloaderPbx.Image = My.Resources.Resources.Animation_LinePreloader
        Me.PreloaderPbx.Location = New System.Drawing.Point(307, 24)
        Me.PreloaderPbx.Name = "PreloaderPbx"
        Me.PreloaderPbx.Size = New System.Drawing.Size(160, 24)
        Me.PreloaderPbx.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PreloaderPbx.TabIndex = 1
        Me.PreloaderPbx.TabStop = False
        '
        'AbortExecutionLnk
        '
        Me.AbortExecutionLnk.ActiveLinkColor = System.Drawing.Color.DarkRed
        Me.AbortExecutionLnk.AutoSize = True
        Me.AbortExecutionLnk.DisabledLinkColor = System.Drawing.Color.LightGray
        Me.AbortExecutionLnk.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AbortExecutionLnk.LinkColor = System.Drawing.Color.DarkRed
        Me.AbortExecutionLnk.Location = New System.Drawing.Point(316, 60)
        Me.AbortExecutionLnk.Name = "AbortExecutionLnk"
        Me.AbortExecutionLnk.Size = New System.Drawing.Size(140, 15)
        Me.AbortExecutionLnk.TabIndex = 3
        Me.AbortExecutionLnk.TabStop = True
        Me.AbortExecutionLnk.Text = "Abort Preview Execution!"
        Me.AbortExecutionLnk.VisitedLinkColor = System.Drawing.Color.DarkRed
        '
        'RefreshTmr
        '
        Me.RefreshTmr.Interval = 250
        '
        'CloseBtn
        '
        Me.CloseBtn.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CloseBtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.CloseBtn.Image = My.Resources.Resources.Image_Okay_016
        Me.CloseBtn.Location = New System.Drawing.Point(834, 37)
        Me.CloseBtn.Name = "CloseBtn"
        Me.CloseBtn.Size = New System.Drawing.Size(28, 26)
        Me.CloseBtn.TabIndex = 1001
        Me.CloseBtn.UseVisualStyleBackColor = True
        Me.CloseBtn.Visible = False
        '
        'ReportPreviewForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(1184, 461)
        Me.Controls.Add(Me.CloseBtn)
        Me.Controls.Add(Me.AbortExecutionLnk)
        Me.Controls.Add(Me.PreloaderPbx)
        Me.Controls.Add(Me.LogVwr)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ReportPreviewForm"
        Me.Text = "Report Preview"
        CType(Me.PreloaderPbx, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LogVwr As LogViewer
    Friend WithEvents PreloaderPbx As PictureBox
    Friend WithEvents AbortExecutionLnk As LinkLabel
    Friend WithEvents RefreshTmr As Timer
    Friend WithEvents CloseBtn As Button
End Class
End Namespace
