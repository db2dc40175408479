Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BrowseCultureForm
    Inherits BaseForm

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BrowseCultureForm))
        Me.ItemsLvw = New System.Windows.Forms.ListView()
        Me.ItemsLvw_NameClm = New System.Windows.Forms.ColumnHeader()
        Me.ItemsLvw_DisplayNameClm = New System.Windows.Forms.ColumnHeader()
        Me.ImagesIlt = New System.Windows.Forms.ImageList(Me.components)
        Me.OkayBtn = New System.Windows.Forms.Button()
        Me.CancelBtn = New System.Windows.Forms.Button()
        Me.FilterFld = New QuabeTor.Designer.Ui.TextField()
        Me.SuspendLayout()
        '
        'ItemsLvw
        '
        Me.ItemsLvw.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ItemsLvw_NameClm, Me.ItemsLvw_DisplayNameClm})
        Me.ItemsLvw.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ItemsLvw.FullRowSelect = True
        Me.ItemsLvw.HideSelection = False
        Me.ItemsLvw.Location = New System.Drawing.Point(15, 91)
        Me.ItemsLvw.Name = "ItemsLvw"
        Me.ItemsLvw.Size = New System.Drawing.Size(707, 228)
        Me.ItemsLvw.SmallImageList = Me.ImagesIlt
        Me.ItemsLvw.TabIndex = 1
        Me.ItemsLvw.UseCompatibleStateImageBehavior = False
        Me.ItemsLvw.View = System.Windows.Forms.View.Details
        '
        'ItemsLvw_NameClm
        '
        Me.ItemsLvw_NameClm.Text = "Name"
        Me.ItemsLvw_NameClm.Width = 100
        '
        'ItemsLvw_DisplayNameClm
        '
        Me.ItemsLvw_DisplayNameClm.Text = "Display Name"
        Me.ItemsLvw_DisplayNameClm.Width = 500
        '
        'ImagesIlt
        '
        Me.ImagesIlt.ImageStream = CType(resources.GetObject("ImagesIlt.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImagesIlt.TransparentColor = System.Drawing.Color.Transparent
        Me.ImagesIlt.Images.SetKeyName(0, "Image.DatasourceElement.016")
        '
        'OkayBtn
        '
        Me.OkayBtn.Anchor = CType(0, System.Windows.Forms.AnchorStyles)
        Me.OkayBtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.OkayBtn.Image = My.Resources.Resources.Image_Okay_016
        Me.OkayBtn.Location = New System.Drawing.Point(675, 412)
        Me.OkayBtn.Name = "OkayBtn"
        Me.OkayBtn.Size = New System.Drawing.Size(28, 26)
        Me.OkayBtn.TabIndex = 1000
        Me.OkayBtn.UseVisualStyleBackColor = True
        '
        'CancelBtn
        '
        Me.CancelBtn.Anchor = CType(0, System.Windows.Forms.AnchorStyles)
        Me.CancelBtn.Image = My.Resources.Resources.Image_Cancel_016
        Me.CancelBtn.Location = New System.Drawing.Point(709, 412)
        Me.CancelBtn.Name = "CancelBtn"
        Me.CancelBtn.Size = New System.Drawing.Size(28, 26)
        Me.CancelBtn.TabIndex = 1001
        Me.CancelBtn.UseVisualStyleBackColor = True
        '
        'FilterFld
        '
        Me.FilterFld.BackColor = System.Drawing.Color.Gainsboro
        Me.FilterFld.Location = New System.Drawing.Point(211, 58)
        Me.FilterFld.Name = "FilterFld"
        Me.FilterFld.Size = New System.Drawing.Size(540, 27)
        Me.FilterFld.TabIndex = 0
        Me.FilterFld.Value = ""
        '
        'BrowseCultureForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(734, 450)
        Me.Controls.Add(Me.ItemsLvw)
        Me.Controls.Add(Me.FilterFld)
        Me.Controls.Add(Me.OkayBtn)
        Me.Controls.Add(Me.CancelBtn)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "BrowseCultureForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "BrowseDatasourceFieldForm"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ItemsLvw As System.Windows.Forms.ListView
    Friend WithEvents ItemsLvw_NameClm As System.Windows.Forms.ColumnHeader
    Friend WithEvents OkayBtn As System.Windows.Forms.Button
    Friend WithEvents CancelBtn As System.Windows.Forms.Button
    Friend WithEvents FilterFld As TextField
    Friend WithEvents ImagesIlt As ImageList
    Friend WithEvents ItemsLvw_DisplayNameClm As ColumnHeader
End Class
End Namespace
