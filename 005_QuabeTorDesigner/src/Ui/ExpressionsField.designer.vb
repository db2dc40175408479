Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExpressionsField
    Inherits BaseControl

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ExpressionsField))
        Me.CreateExpressionBtn = New System.Windows.Forms.Button()
        Me.ExpressionsLvw = New System.Windows.Forms.ListView()
        Me.ExpressionsLvw_CodeClm = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ImagesIlt = New System.Windows.Forms.ImageList(Me.components)
        Me.EditExpressionBtn = New System.Windows.Forms.Button()
        Me.DeleteExpressionBtn = New System.Windows.Forms.Button()
        Me.BrowseDatasourceFieldValueBtn = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'CreateExpressionBtn
        '
        Me.CreateExpressionBtn.Anchor = CType(0,System.Windows.Forms.AnchorStyles)
        Me.CreateExpressionBtn.FlatAppearance.BorderSize = 0
        Me.CreateExpressionBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CreateExpressionBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_New_016
        Me.CreateExpressionBtn.Location = New System.Drawing.Point(898, -1)
        Me.CreateExpressionBtn.Name = "CreateExpressionBtn"
        Me.CreateExpressionBtn.Size = New System.Drawing.Size(28, 26)
        Me.CreateExpressionBtn.TabIndex = 2
        Me.CreateExpressionBtn.UseVisualStyleBackColor = true
        '
        'ExpressionsLvw
        '
        Me.ExpressionsLvw.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ExpressionsLvw_CodeClm})
        Me.ExpressionsLvw.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.ExpressionsLvw.FullRowSelect = true
        Me.ExpressionsLvw.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.ExpressionsLvw.HideSelection = false
        Me.ExpressionsLvw.Location = New System.Drawing.Point(0, 0)
        Me.ExpressionsLvw.Name = "ExpressionsLvw"
        Me.ExpressionsLvw.Size = New System.Drawing.Size(891, 398)
        Me.ExpressionsLvw.SmallImageList = Me.ImagesIlt
        Me.ExpressionsLvw.TabIndex = 3
        Me.ExpressionsLvw.UseCompatibleStateImageBehavior = false
        Me.ExpressionsLvw.View = System.Windows.Forms.View.Details
        '
        'ExpressionsLvw_CodeClm
        '
        Me.ExpressionsLvw_CodeClm.Text = "Code"
        Me.ExpressionsLvw_CodeClm.Width = 363
        '
        'ImagesIlt
        '
        Me.ImagesIlt.ImageStream = CType(resources.GetObject("ImagesIlt.ImageStream"),System.Windows.Forms.ImageListStreamer)
        Me.ImagesIlt.TransparentColor = System.Drawing.Color.Transparent
        Me.ImagesIlt.Images.SetKeyName(0,"Image.Expression.016")
        '
        'EditExpressionBtn
        '
        Me.EditExpressionBtn.Anchor = CType(0,System.Windows.Forms.AnchorStyles)
        Me.EditExpressionBtn.FlatAppearance.BorderSize = 0
        Me.EditExpressionBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.EditExpressionBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Edit_016
        Me.EditExpressionBtn.Location = New System.Drawing.Point(898, 26)
        Me.EditExpressionBtn.Name = "EditExpressionBtn"
        Me.EditExpressionBtn.Size = New System.Drawing.Size(28, 26)
        Me.EditExpressionBtn.TabIndex = 4
        Me.EditExpressionBtn.UseVisualStyleBackColor = true
        '
        'DeleteExpressionBtn
        '
        Me.DeleteExpressionBtn.Anchor = CType(0,System.Windows.Forms.AnchorStyles)
        Me.DeleteExpressionBtn.FlatAppearance.BorderSize = 0
        Me.DeleteExpressionBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.DeleteExpressionBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Delete_016
        Me.DeleteExpressionBtn.Location = New System.Drawing.Point(898, 53)
        Me.DeleteExpressionBtn.Name = "DeleteExpressionBtn"
        Me.DeleteExpressionBtn.Size = New System.Drawing.Size(28, 26)
        Me.DeleteExpressionBtn.TabIndex = 5
        Me.DeleteExpressionBtn.UseVisualStyleBackColor = true
        '
        'BrowseDatasourceFieldValueBtn
        '
        Me.BrowseDatasourceFieldValueBtn.Anchor = CType(0,System.Windows.Forms.AnchorStyles)
        Me.BrowseDatasourceFieldValueBtn.FlatAppearance.BorderSize = 0
        Me.BrowseDatasourceFieldValueBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BrowseDatasourceFieldValueBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Value_016
        Me.BrowseDatasourceFieldValueBtn.Location = New System.Drawing.Point(898, 372)
        Me.BrowseDatasourceFieldValueBtn.Name = "BrowseDatasourceFieldValueBtn"
        Me.BrowseDatasourceFieldValueBtn.Size = New System.Drawing.Size(28, 26)
        Me.BrowseDatasourceFieldValueBtn.TabIndex = 6
        Me.BrowseDatasourceFieldValueBtn.UseVisualStyleBackColor = true
        Me.BrowseDatasourceFieldValueBtn.Visible = false
        '
        'ExpressionsField
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.BrowseDatasourceFieldValueBtn)
        Me.Controls.Add(Me.DeleteExpressionBtn)
        Me.Controls.Add(Me.EditExpressionBtn)
        Me.Controls.Add(Me.ExpressionsLvw)
        Me.Controls.Add(Me.CreateExpressionBtn)
        Me.Name = "ExpressionsField"
        Me.Size = New System.Drawing.Size(925, 398)
        Me.ResumeLayout(false)

End Sub

    Friend WithEvents CreateExpressionBtn As Button
    Friend WithEvents ExpressionsLvw As ListView
    Friend WithEvents ExpressionsLvw_CodeClm As ColumnHeader
    Friend WithEvents EditExpressionBtn As Button
    Friend WithEvents DeleteExpressionBtn As Button
    Friend WithEvents ImagesIlt As ImageList
    Friend WithEvents BrowseDatasourceFieldValueBtn As Button
End Class
End Namespace
