Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ManageGlobalStylesForm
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ManageGlobalStylesForm))
        Me.ItemsLvw = New System.Windows.Forms.ListView()
        Me.ItemsLvw_NameClm = New System.Windows.Forms.ColumnHeader()
        Me.ItemsLvw_TypeClm = New System.Windows.Forms.ColumnHeader()
        Me.ImagesIlt = New System.Windows.Forms.ImageList(Me.components)
        Me.DeleteBtn = New System.Windows.Forms.Button()
        Me.EditBtn = New System.Windows.Forms.Button()
        Me.CreateBtn = New System.Windows.Forms.Button()
        Me.OkayBtn = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ItemsLvw
        '
        Me.ItemsLvw.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ItemsLvw_NameClm, Me.ItemsLvw_TypeClm})
        Me.ItemsLvw.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ItemsLvw.FullRowSelect = True
        Me.ItemsLvw.HideSelection = False
        Me.ItemsLvw.Location = New System.Drawing.Point(12, 12)
        Me.ItemsLvw.Name = "ItemsLvw"
        Me.ItemsLvw.Size = New System.Drawing.Size(559, 367)
        Me.ItemsLvw.SmallImageList = Me.ImagesIlt
        Me.ItemsLvw.TabIndex = 1
        Me.ItemsLvw.UseCompatibleStateImageBehavior = False
        Me.ItemsLvw.View = System.Windows.Forms.View.Details
        '
        'ItemsLvw_NameClm
        '
        Me.ItemsLvw_NameClm.Text = "Name"
        Me.ItemsLvw_NameClm.Width = 250
        '
        'ItemsLvw_TypeClm
        '
        Me.ItemsLvw_TypeClm.Text = "Type"
        Me.ItemsLvw_TypeClm.Width = 275
        '
        'ImagesIlt
        '
        Me.ImagesIlt.ImageStream = CType(resources.GetObject("ImagesIlt.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImagesIlt.TransparentColor = System.Drawing.Color.Transparent
        Me.ImagesIlt.Images.SetKeyName(0, "Image.Style.016")
        '
        'DeleteBtn
        '
        Me.DeleteBtn.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DeleteBtn.Image = CType(My.Resources.Image_Delete_016, System.Drawing.Image)
        Me.DeleteBtn.Location = New System.Drawing.Point(591, 66)
        Me.DeleteBtn.Name = "DeleteBtn"
        Me.DeleteBtn.Size = New System.Drawing.Size(28, 26)
        Me.DeleteBtn.TabIndex = 10009
        Me.DeleteBtn.UseVisualStyleBackColor = True
        '
        'EditBtn
        '
        Me.EditBtn.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.EditBtn.Image = CType(My.Resources.Image_Edit_016, System.Drawing.Image)
        Me.EditBtn.Location = New System.Drawing.Point(591, 39)
        Me.EditBtn.Name = "EditBtn"
        Me.EditBtn.Size = New System.Drawing.Size(28, 26)
        Me.EditBtn.TabIndex = 10008
        Me.EditBtn.UseVisualStyleBackColor = True
        '
        'CreateBtn
        '
        Me.CreateBtn.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CreateBtn.Image = CType(My.Resources.Image_New_016, System.Drawing.Image)
        Me.CreateBtn.Location = New System.Drawing.Point(591, 12)
        Me.CreateBtn.Name = "CreateBtn"
        Me.CreateBtn.Size = New System.Drawing.Size(28, 26)
        Me.CreateBtn.TabIndex = 10006
        Me.CreateBtn.UseVisualStyleBackColor = True
        '
        'OkayBtn
        '
        Me.OkayBtn.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OkayBtn.Image = CType(My.Resources.Image_Okay_016, System.Drawing.Image)
        Me.OkayBtn.Location = New System.Drawing.Point(591, 353)
        Me.OkayBtn.Name = "OkayBtn"
        Me.OkayBtn.Size = New System.Drawing.Size(28, 26)
        Me.OkayBtn.TabIndex = 10007
        Me.OkayBtn.UseVisualStyleBackColor = True
        '
        'ManageGlobalStylesForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(631, 395)
        Me.Controls.Add(Me.DeleteBtn)
        Me.Controls.Add(Me.EditBtn)
        Me.Controls.Add(Me.CreateBtn)
        Me.Controls.Add(Me.OkayBtn)
        Me.Controls.Add(Me.ItemsLvw)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ManageGlobalStylesForm"
        Me.Text = "ManageGlobalStylesForm"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ItemsLvw As System.Windows.Forms.ListView
    Friend WithEvents ItemsLvw_NameClm As System.Windows.Forms.ColumnHeader
    Friend WithEvents DeleteBtn As System.Windows.Forms.Button
    Friend WithEvents EditBtn As System.Windows.Forms.Button
    Friend WithEvents CreateBtn As System.Windows.Forms.Button
    Friend WithEvents OkayBtn As System.Windows.Forms.Button
    Friend WithEvents ImagesIlt As System.Windows.Forms.ImageList
    Friend WithEvents ItemsLvw_TypeClm As System.Windows.Forms.ColumnHeader
End Class
End Namespace
