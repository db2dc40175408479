Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DatasourceFieldsField
    Inherits Global.QuabeTor.Designer.Ui.BaseControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DatasourceFieldsField))
        Me.AddFieldBtn = New System.Windows.Forms.Button()
        Me.ImagesIlt = New System.Windows.Forms.ImageList(Me.components)
        Me.RemoveFieldBtn = New System.Windows.Forms.Button()
        Me.FieldsLst = New QuabeTor.Designer.Ui.List()
        Me.BorderPnl = New System.Windows.Forms.Panel()
        Me.BorderPnl.SuspendLayout()
        Me.SuspendLayout()
        '
        'AddFieldBtn
        '
        Me.AddFieldBtn.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.AddFieldBtn.FlatAppearance.BorderSize = 0
        Me.AddFieldBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.AddFieldBtn.Image = My.Resources.Resources.Image_Add_016
        Me.AddFieldBtn.Location = New System.Drawing.Point(898, -1)
        Me.AddFieldBtn.Name = "AddFieldBtn"
        Me.AddFieldBtn.Size = New System.Drawing.Size(28, 26)
        Me.AddFieldBtn.TabIndex = 2
        Me.AddFieldBtn.UseVisualStyleBackColor = True
        '
        'ImagesIlt
        '
        Me.ImagesIlt.ImageStream = CType(resources.GetObject("ImagesIlt.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImagesIlt.TransparentColor = System.Drawing.Color.Transparent
        Me.ImagesIlt.Images.SetKeyName(0, "Image.DatasourceField.016")
        '
        'RemoveFieldBtn
        '
        Me.RemoveFieldBtn.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.RemoveFieldBtn.FlatAppearance.BorderSize = 0
        Me.RemoveFieldBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RemoveFieldBtn.Image = My.Resources.Resources.Image_Remove_016
        Me.RemoveFieldBtn.Location = New System.Drawing.Point(898, 26)
        Me.RemoveFieldBtn.Name = "RemoveFieldBtn"
        Me.RemoveFieldBtn.Size = New System.Drawing.Size(28, 26)
        Me.RemoveFieldBtn.TabIndex = 5
        Me.RemoveFieldBtn.UseVisualStyleBackColor = True
        '
        'FieldsLst
        '
        Me.FieldsLst.AutoScroll = True
        Me.FieldsLst.BackColor = System.Drawing.Color.White
        Me.FieldsLst.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FieldsLst.Location = New System.Drawing.Point(1, 1)
        Me.FieldsLst.Name = "FieldsLst"
        Me.FieldsLst.Size = New System.Drawing.Size(522, 330)
        Me.FieldsLst.TabIndex = 6
        '
        'BorderPnl
        '
        Me.BorderPnl.BackColor = System.Drawing.Color.Gainsboro
        Me.BorderPnl.Controls.Add(Me.FieldsLst)
        Me.BorderPnl.Location = New System.Drawing.Point(40, 26)
        Me.BorderPnl.Name = "BorderPnl"
        Me.BorderPnl.Padding = New System.Windows.Forms.Padding(1)
        Me.BorderPnl.Size = New System.Drawing.Size(524, 332)
        Me.BorderPnl.TabIndex = 7
        '
        'DatasourceFieldsField
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.BorderPnl)
        Me.Controls.Add(Me.RemoveFieldBtn)
        Me.Controls.Add(Me.AddFieldBtn)
        Me.Name = "DatasourceFieldsField"
        Me.Size = New System.Drawing.Size(925, 398)
        Me.BorderPnl.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents AddFieldBtn As System.Windows.Forms.Button
    Friend WithEvents RemoveFieldBtn As System.Windows.Forms.Button
    Friend WithEvents ImagesIlt As ImageList
    Friend WithEvents FieldsLst As List
    Friend WithEvents BorderPnl As Panel
End Class
End Namespace
