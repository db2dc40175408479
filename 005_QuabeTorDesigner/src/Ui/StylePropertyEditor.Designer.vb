Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class StylePropertyEditor
    Inherits BaseControl

    'Control overrides dispose to clean up the component list.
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

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ImagePbx = New System.Windows.Forms.PictureBox()
        Me.TitleLbl = New System.Windows.Forms.Label()
        Me.ApplicationModeFld = New QuabeTor.Designer.Ui.DropDownField()
        Me.ExpressionFld = New QuabeTor.Designer.Ui.ExpressionField()
        Me.DropDownFld = New QuabeTor.Designer.Ui.DropDownField()
        Me.ColorFld = New QuabeTor.Designer.Ui.ColorField()
        Me.NumberFld = New QuabeTor.Designer.Ui.NumberField()
        CType(Me.ImagePbx, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ImagePbx
        '
        Me.ImagePbx.Image = My.Resources.Resources.Image_FontName_016
        Me.ImagePbx.Location = New System.Drawing.Point(2, 5)
        Me.ImagePbx.Name = "ImagePbx"
        Me.ImagePbx.Size = New System.Drawing.Size(16, 16)
        Me.ImagePbx.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.ImagePbx.TabIndex = 0
        Me.ImagePbx.TabStop = False
        '
        'TitleLbl
        '
        Me.TitleLbl.AutoEllipsis = True
        Me.TitleLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TitleLbl.Location = New System.Drawing.Point(36, 1)
        Me.TitleLbl.Name = "TitleLbl"
        Me.TitleLbl.Size = New System.Drawing.Size(130, 23)
        Me.TitleLbl.TabIndex = 1
        Me.TitleLbl.Text = "Title#"
        Me.TitleLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ApplicationModeFld
        '
        Me.ApplicationModeFld.BackColor = System.Drawing.Color.Gainsboro
        Me.ApplicationModeFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ApplicationModeFld.Location = New System.Drawing.Point(176, 0)
        Me.ApplicationModeFld.Name = "ApplicationModeFld"
        Me.ApplicationModeFld.Size = New System.Drawing.Size(320, 27)
        Me.ApplicationModeFld.TabIndex = 2
        '
        'ExpressionFld
        '
        Me.ExpressionFld.BackColor = System.Drawing.Color.Gainsboro
        Me.ExpressionFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DataTableCellStyleProperty
        Me.ExpressionFld.Location = New System.Drawing.Point(176, 33)
        Me.ExpressionFld.Name = "ExpressionFld"
        Me.ExpressionFld.Size = New System.Drawing.Size(324, 27)
        Me.ExpressionFld.TabIndex = 3
        Me.ExpressionFld.Value = Nothing
        '
        'DropDownFld
        '
        Me.DropDownFld.BackColor = System.Drawing.Color.Gainsboro
        Me.DropDownFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DropDownFld.Location = New System.Drawing.Point(176, 33)
        Me.DropDownFld.Name = "DropDownFld"
        Me.DropDownFld.Size = New System.Drawing.Size(320, 27)
        Me.DropDownFld.TabIndex = 4
        '
        'ColorFld
        '
        Me.ColorFld.BackColor = System.Drawing.Color.Gainsboro
        Me.ColorFld.Location = New System.Drawing.Point(176, 30)
        Me.ColorFld.Name = "ColorFld"
        Me.ColorFld.Size = New System.Drawing.Size(332, 27)
        Me.ColorFld.TabIndex = 5
        Me.ColorFld.Value = System.Drawing.Color.White
        '
        'NumberFld
        '
        Me.NumberFld.BackColor = System.Drawing.Color.Gainsboro
        Me.NumberFld.Location = New System.Drawing.Point(165, 30)
        Me.NumberFld.Name = "NumberFld"
        Me.NumberFld.Size = New System.Drawing.Size(332, 27)
        Me.NumberFld.TabIndex = 6
        Me.NumberFld.Value = 0
        '
        'StylePropertyEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.NumberFld)
        Me.Controls.Add(Me.ColorFld)
        Me.Controls.Add(Me.DropDownFld)
        Me.Controls.Add(Me.ExpressionFld)
        Me.Controls.Add(Me.ApplicationModeFld)
        Me.Controls.Add(Me.TitleLbl)
        Me.Controls.Add(Me.ImagePbx)
        Me.Name = "StylePropertyEditor"
        Me.Size = New System.Drawing.Size(500, 60)
        CType(Me.ImagePbx, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ImagePbx As System.Windows.Forms.PictureBox
    Friend WithEvents TitleLbl As Label
    Friend WithEvents ApplicationModeFld As DropDownField
    Friend WithEvents ExpressionFld As ExpressionField
    Friend WithEvents DropDownFld As DropDownField
    Friend WithEvents ColorFld As ColorField
    Friend WithEvents NumberFld As NumberField
End Class
End Namespace
