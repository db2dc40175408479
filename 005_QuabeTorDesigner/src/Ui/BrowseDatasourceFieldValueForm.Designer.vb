Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class BrowseDatasourceFieldValueForm
    Inherits BaseForm

#Region " Windows Form Designer generated code "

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BrowseDatasourceFieldValueForm))
        Me.ItemsLvw = New System.Windows.Forms.ListView()
        Me.ItemsLvw_ValueClm = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ImagesIlt = New System.Windows.Forms.ImageList(Me.components)
        Me.OkayBtn = New System.Windows.Forms.Button()
        Me.CancelBtn = New System.Windows.Forms.Button()
        Me.FilterFld = New QuabeTor.Designer.Ui.TextField()
        Me.SuspendLayout()
        '
        'ItemsLvw
        '
        Me.ItemsLvw.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ItemsLvw_ValueClm})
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
        'ItemsLvw_ValueClm
        '
        Me.ItemsLvw_ValueClm.Text = "Name"
        Me.ItemsLvw_ValueClm.Width = 675
        '
        'ImagesIlt
        '
        Me.ImagesIlt.ImageStream = CType(resources.GetObject("ImagesIlt.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImagesIlt.TransparentColor = System.Drawing.Color.Transparent
        Me.ImagesIlt.Images.SetKeyName(0, "Image.Value.016")
        '
        'OkayBtn
        '
        Me.OkayBtn.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OkayBtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.OkayBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Okay_016
        Me.OkayBtn.Location = New System.Drawing.Point(675, 412)
        Me.OkayBtn.Name = "OkayBtn"
        Me.OkayBtn.Size = New System.Drawing.Size(28, 26)
        Me.OkayBtn.TabIndex = 1000
        Me.OkayBtn.UseVisualStyleBackColor = True
        '
        'CancelBtn
        '
        Me.CancelBtn.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CancelBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Cancel_016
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
        'BrowseDatasourceFieldValueForm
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
        Me.Name = "BrowseDatasourceFieldValueForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "BrowseDatasourceFieldValueForm"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ItemsLvw As System.Windows.Forms.ListView
    Friend WithEvents ItemsLvw_ValueClm As System.Windows.Forms.ColumnHeader
    Friend WithEvents OkayBtn As System.Windows.Forms.Button
    Friend WithEvents CancelBtn As System.Windows.Forms.Button
    Friend WithEvents FilterFld As TextField
    Friend WithEvents ImagesIlt As System.Windows.Forms.ImageList
#End Region

End Class
End Namespace
