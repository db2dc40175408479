Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ContentEditorHost
    Inherits BaseControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ContentEditorHost))
        Me.ContainerPnl = New System.Windows.Forms.Panel()
        Me.PlaceholderLbl = New System.Windows.Forms.Label()
        Me.EditorsTab = New System.Windows.Forms.TabControl()
        Me.ImagesIlt = New System.Windows.Forms.ImageList(Me.components)
        Me.TitleLbl = New System.Windows.Forms.Label()
        Me.ContainerPnl.SuspendLayout()
        Me.EditorsTab.SuspendLayout()
        Me.SuspendLayout()
        '
        'ContainerPnl
        '
        Me.ContainerPnl.BackColor = System.Drawing.SystemColors.Control
        Me.ContainerPnl.Controls.Add(Me.PlaceholderLbl)
        Me.ContainerPnl.Controls.Add(Me.EditorsTab)
        Me.ContainerPnl.Controls.Add(Me.TitleLbl)
        Me.ContainerPnl.Location = New System.Drawing.Point(3, 3)
        Me.ContainerPnl.Name = "ContainerPnl"
        Me.ContainerPnl.Size = New System.Drawing.Size(465, 222)
        Me.ContainerPnl.TabIndex = 0
        '
        'PlaceholderLbl
        '
        Me.PlaceholderLbl.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PlaceholderLbl.Location = New System.Drawing.Point(95, 104)
        Me.PlaceholderLbl.Name = "PlaceholderLbl"
        Me.PlaceholderLbl.Size = New System.Drawing.Size(295, 77)
        Me.PlaceholderLbl.TabIndex = 8
        Me.PlaceholderLbl.Text = "Please select an object whose properties to display."
        Me.PlaceholderLbl.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'EditorsTab
        '
        Me.EditorsTab.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EditorsTab.ImageList = Me.ImagesIlt
        Me.EditorsTab.ItemSize = New System.Drawing.Size(91, 30)
        Me.EditorsTab.Location = New System.Drawing.Point(25, 71)
        Me.EditorsTab.Margin = New System.Windows.Forms.Padding(0, 50, 0, 0)
        Me.EditorsTab.Name = "EditorsTab"
        Me.EditorsTab.SelectedIndex = 0
        Me.EditorsTab.Size = New System.Drawing.Size(421, 123)
        Me.EditorsTab.TabIndex = 14
        '
        'ImagesIlt
        '
        Me.ImagesIlt.ImageStream = CType(resources.GetObject("ImagesIlt.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImagesIlt.TransparentColor = System.Drawing.Color.Transparent
        Me.ImagesIlt.Images.SetKeyName(0, "Image.HtmlPage.016")
        Me.ImagesIlt.Images.SetKeyName(1, "Image.VbNet.016")
        Me.ImagesIlt.Images.SetKeyName(2, "Image.MicrosoftExcel.016")
        Me.ImagesIlt.Images.SetKeyName(3, "Image.MicrosoftExcelWithMacros.016")
        Me.ImagesIlt.Images.SetKeyName(4, "Image.MicrosoftPowerPoint.016")
        Me.ImagesIlt.Images.SetKeyName(5, "Image.MicrosoftWord.016")
        Me.ImagesIlt.Images.SetKeyName(6, "Image.Csv.016")
        Me.ImagesIlt.Images.SetKeyName(7, "Image.Xml.016")
        '
        'TitleLbl
        '
        Me.TitleLbl.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(107, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.TitleLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TitleLbl.ForeColor = System.Drawing.Color.White
        Me.TitleLbl.Location = New System.Drawing.Point(43, 14)
        Me.TitleLbl.Name = "TitleLbl"
        Me.TitleLbl.Size = New System.Drawing.Size(194, 43)
        Me.TitleLbl.TabIndex = 1
        Me.TitleLbl.Text = "CONTENT EDITOR"
        Me.TitleLbl.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ContentEditorHost
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Controls.Add(Me.ContainerPnl)
        Me.Name = "ContentEditorHost"
        Me.Size = New System.Drawing.Size(488, 228)
        Me.ContainerPnl.ResumeLayout(False)
        Me.EditorsTab.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ContainerPnl As Panel
    Friend WithEvents TitleLbl As Label
    Friend WithEvents PlaceholderLbl As Label
    Friend WithEvents EditorsTab As TabControl
    Friend WithEvents ImagesIlt As ImageList
End Class
End Namespace
