Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PageSizePropertyGridEditor
    Inherits StackedPropertyGridEditor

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
        Me.WidthFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor
        Me.HeightFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor
        Me.MarginTopFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor
        Me.MarginBottomFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor
        Me.MarginLeftFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor
        Me.MarginRightFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor
        Me.SuspendLayout()
        '
        'WidthFld
        '
        Me.WidthFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.WidthFld.Location = New System.Drawing.Point(13, 3)
        Me.WidthFld.MaximumNumber = 10000
        Me.WidthFld.MinimumNumber = 0
        Me.WidthFld.Name = "WidthFld"
        Me.WidthFld.Size = New System.Drawing.Size(472, 23)
        Me.WidthFld.TabIndex = 1
        Me.WidthFld.Tag = ""
        Me.WidthFld.Title = "[@Designer.Ui.PageSizePropertyGridEditor.Width.Title@]"
        Me.WidthFld.Tooltip = "[@Designer.Ui.PageSizePropertyGridEditor.Width.Tooltip@]"
        Me.WidthFld.Value = 0
        '
        'HeightFld
        '
        Me.HeightFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.HeightFld.Location = New System.Drawing.Point(3, 32)
        Me.HeightFld.MaximumNumber = 10000
        Me.HeightFld.MinimumNumber = 0
        Me.HeightFld.Name = "HeightFld"
        Me.HeightFld.Size = New System.Drawing.Size(472, 23)
        Me.HeightFld.TabIndex = 2
        Me.HeightFld.Tag = ""
        Me.HeightFld.Title = "[@Designer.Ui.PageSizePropertyGridEditor.Height.Title@]"
        Me.HeightFld.Tooltip = "[@Designer.Ui.PageSizePropertyGridEditor.Height.Tooltip@]"
        Me.HeightFld.Value = 0
        '
        'MarginTopFld
        '
        Me.MarginTopFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.MarginTopFld.Location = New System.Drawing.Point(0, 61)
        Me.MarginTopFld.MaximumNumber = 10000
        Me.MarginTopFld.MinimumNumber = 0
        Me.MarginTopFld.Name = "MarginTopFld"
        Me.MarginTopFld.Size = New System.Drawing.Size(472, 23)
        Me.MarginTopFld.TabIndex = 3
        Me.MarginTopFld.Tag = ""
        Me.MarginTopFld.Title = "[@Designer.Ui.PageSizePropertyGridEditor.MarginTop.Title@]"
        Me.MarginTopFld.Tooltip = "[@Designer.Ui.PageSizePropertyGridEditor.MarginTop.Tooltip@]"
        Me.MarginTopFld.Value = 0
        '
        'MarginBottomFld
        '
        Me.MarginBottomFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.MarginBottomFld.Location = New System.Drawing.Point(3, 90)
        Me.MarginBottomFld.MaximumNumber = 10000
        Me.MarginBottomFld.MinimumNumber = 0
        Me.MarginBottomFld.Name = "MarginBottomFld"
        Me.MarginBottomFld.Size = New System.Drawing.Size(472, 23)
        Me.MarginBottomFld.TabIndex = 4
        Me.MarginBottomFld.Tag = ""
        Me.MarginBottomFld.Title = "[@Designer.Ui.PageSizePropertyGridEditor.MarginBottom.Title@]"
        Me.MarginBottomFld.Tooltip = "[@Designer.Ui.PageSizePropertyGridEditor.MarginBottom.Tooltip@]"
        Me.MarginBottomFld.Value = 0
        '
        'MarginLeftFld
        '
        Me.MarginLeftFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.MarginLeftFld.Location = New System.Drawing.Point(3, 119)
        Me.MarginLeftFld.MaximumNumber = 10000
        Me.MarginLeftFld.MinimumNumber = 0
        Me.MarginLeftFld.Name = "MarginLeftFld"
        Me.MarginLeftFld.Size = New System.Drawing.Size(472, 23)
        Me.MarginLeftFld.TabIndex = 5
        Me.MarginLeftFld.Tag = ""
        Me.MarginLeftFld.Title = "[@Designer.Ui.PageSizePropertyGridEditor.MarginLeft.Title@]"
        Me.MarginLeftFld.Tooltip = "[@Designer.Ui.PageSizePropertyGridEditor.MarginLeft.Tooltip@]"
        Me.MarginLeftFld.Value = 0
        '
        'MarginRightFld
        '
        Me.MarginRightFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.MarginRightFld.Location = New System.Drawing.Point(3, 148)
        Me.MarginRightFld.MaximumNumber = 10000
        Me.MarginRightFld.MinimumNumber = 0
        Me.MarginRightFld.Name = "MarginRightFld"
        Me.MarginRightFld.Size = New System.Drawing.Size(472, 23)
        Me.MarginRightFld.TabIndex = 6
        Me.MarginRightFld.Tag = ""
        Me.MarginRightFld.Title = "[@Designer.Ui.PageSizePropertyGridEditor.MarginRight.Title@]"
        Me.MarginRightFld.Tooltip = "[@Designer.Ui.PageSizePropertyGridEditor.MarginRight.Tooltip@]"
        Me.MarginRightFld.Value = 0
        '
        'PageSizePropertyGridEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.MarginRightFld)
        Me.Controls.Add(Me.MarginLeftFld)
        Me.Controls.Add(Me.MarginBottomFld)
        Me.Controls.Add(Me.MarginTopFld)
        Me.Controls.Add(Me.HeightFld)
        Me.Controls.Add(Me.WidthFld)
        Me.Name = "PageSizePropertyGridEditor"
        Me.Size = New System.Drawing.Size(488, 179)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents WidthFld As QuabeTor.Designer.Ui.NumberPropertyGridEditor
    Friend WithEvents HeightFld As QuabeTor.Designer.Ui.NumberPropertyGridEditor
    Friend WithEvents MarginTopFld As QuabeTor.Designer.Ui.NumberPropertyGridEditor
    Friend WithEvents MarginBottomFld As QuabeTor.Designer.Ui.NumberPropertyGridEditor
    Friend WithEvents MarginLeftFld As QuabeTor.Designer.Ui.NumberPropertyGridEditor
    Friend WithEvents MarginRightFld As QuabeTor.Designer.Ui.NumberPropertyGridEditor
End Class
End Namespace
