Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AdditionalInformationHost
    Inherits QuabeTor.Designer.Ui.BaseControl

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AdditionalInformationHost))
        Me.ContainerPnl = New System.Windows.Forms.Panel()
        Me.ViewsTab = New System.Windows.Forms.TabControl()
        Me.ViewsTab_NotificationsTpg = New System.Windows.Forms.TabPage()
        Me.ViewsTab_NotificationsTpg_ValidationMessageVwr = New QuabeTor.Designer.Ui.ValidationMessageViewer()
        Me.ImagesIlt = New System.Windows.Forms.ImageList(Me.components)
        Me.TitleLbl = New System.Windows.Forms.Label()
        Me.ValidatorTmr = New System.Windows.Forms.Timer(Me.components)
        Me.ContainerPnl.SuspendLayout()
        Me.ViewsTab.SuspendLayout()
        Me.ViewsTab_NotificationsTpg.SuspendLayout()
        Me.SuspendLayout()
        '
        'ContainerPnl
        '
        Me.ContainerPnl.BackColor = System.Drawing.SystemColors.Control
        Me.ContainerPnl.Controls.Add(Me.ViewsTab)
        Me.ContainerPnl.Controls.Add(Me.TitleLbl)
        Me.ContainerPnl.Location = New System.Drawing.Point(50, 3)
        Me.ContainerPnl.Name = "ContainerPnl"
        Me.ContainerPnl.Size = New System.Drawing.Size(465, 222)
        Me.ContainerPnl.TabIndex = 1
        '
        'ViewsTab
        '
        Me.ViewsTab.Controls.Add(Me.ViewsTab_NotificationsTpg)
        Me.ViewsTab.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ViewsTab.ImageList = Me.ImagesIlt
        Me.ViewsTab.ItemSize = New System.Drawing.Size(91, 30)
        Me.ViewsTab.Location = New System.Drawing.Point(25, 71)
        Me.ViewsTab.Margin = New System.Windows.Forms.Padding(0, 50, 0, 0)
        Me.ViewsTab.Name = "ViewsTab"
        Me.ViewsTab.SelectedIndex = 0
        Me.ViewsTab.Size = New System.Drawing.Size(421, 123)
        Me.ViewsTab.TabIndex = 14
        '
        'ViewsTab_NotificationsTpg
        '
        Me.ViewsTab_NotificationsTpg.Controls.Add(Me.ViewsTab_NotificationsTpg_ValidationMessageVwr)
        Me.ViewsTab_NotificationsTpg.ImageKey = "Image.Notification.016"
        Me.ViewsTab_NotificationsTpg.Location = New System.Drawing.Point(4, 34)
        Me.ViewsTab_NotificationsTpg.Name = "ViewsTab_NotificationsTpg"
        Me.ViewsTab_NotificationsTpg.Size = New System.Drawing.Size(413, 85)
        Me.ViewsTab_NotificationsTpg.TabIndex = 1
        Me.ViewsTab_NotificationsTpg.Text = "Notifications"
        Me.ViewsTab_NotificationsTpg.UseVisualStyleBackColor = True
        '
        'ViewsTab_NotificationsTpg_ValidationMessageVwr
        '
        Me.ViewsTab_NotificationsTpg_ValidationMessageVwr.AutoScroll = True
        Me.ViewsTab_NotificationsTpg_ValidationMessageVwr.BackColor = System.Drawing.Color.White
        Me.ViewsTab_NotificationsTpg_ValidationMessageVwr.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ViewsTab_NotificationsTpg_ValidationMessageVwr.Location = New System.Drawing.Point(0, 0)
        Me.ViewsTab_NotificationsTpg_ValidationMessageVwr.Name = "ViewsTab_NotificationsTpg_ValidationMessageVwr"
        Me.ViewsTab_NotificationsTpg_ValidationMessageVwr.Size = New System.Drawing.Size(413, 85)
        Me.ViewsTab_NotificationsTpg_ValidationMessageVwr.TabIndex = 0
        '
        'ImagesIlt
        '
        Me.ImagesIlt.ImageStream = CType(resources.GetObject("ImagesIlt.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImagesIlt.TransparentColor = System.Drawing.Color.Transparent
        Me.ImagesIlt.Images.SetKeyName(0, "Image.Preview.016")
        Me.ImagesIlt.Images.SetKeyName(1, "Image.Notification.016")
        '
        'TitleLbl
        '
        Me.TitleLbl.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(107, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.TitleLbl.Cursor = System.Windows.Forms.Cursors.Hand
        Me.TitleLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TitleLbl.ForeColor = System.Drawing.Color.White
        Me.TitleLbl.Location = New System.Drawing.Point(43, 14)
        Me.TitleLbl.Name = "TitleLbl"
        Me.TitleLbl.Size = New System.Drawing.Size(194, 43)
        Me.TitleLbl.TabIndex = 1
        Me.TitleLbl.Text = "CONTENT EDITOR"
        Me.TitleLbl.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ValidatorTmr
        '
        Me.ValidatorTmr.Interval = 1000
        '
        'AdditionalInformationHost
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Controls.Add(Me.ContainerPnl)
        Me.Name = "AdditionalInformationHost"
        Me.Size = New System.Drawing.Size(1146, 348)
        Me.ContainerPnl.ResumeLayout(False)
        Me.ViewsTab.ResumeLayout(False)
        Me.ViewsTab_NotificationsTpg.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ContainerPnl As Panel
    Friend WithEvents ViewsTab As TabControl
    Friend WithEvents TitleLbl As Label
    Friend WithEvents ImagesIlt As ImageList
    Friend WithEvents ViewsTab_NotificationsTpg As TabPage
    Friend WithEvents ViewsTab_NotificationsTpg_ValidationMessageVwr As ValidationMessageViewer
    Friend WithEvents ValidatorTmr As Timer
End Class
End Namespace
