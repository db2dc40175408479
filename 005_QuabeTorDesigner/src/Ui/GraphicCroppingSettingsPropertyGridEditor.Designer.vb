Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GraphicCroppingSettingsPropertyGridEditor
    Inherits QuabeTor.Designer.Ui.StackedPropertyGridEditor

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
        Me.ModeFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.CustomTopCropFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor()
        Me.CustomBottomCropFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor()
        Me.CustomLeftCropFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor()
        Me.CustomRightCropFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor()
        Me.SuspendLayout()
        '
        'ModeFld
        '
        Me.ModeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ModeFld.Location = New System.Drawing.Point(3, 3)
        Me.ModeFld.Name = "ModeFld"
        Me.ModeFld.Size = New System.Drawing.Size(460, 24)
        Me.ModeFld.TabIndex = 0
        Me.ModeFld.Tag = "0"
        Me.ModeFld.Title = "[@Designer.Ui.GraphicCroppingSettingsPropertyGridEditor.Mode.Title@]"
        Me.ModeFld.Tooltip = "[@Designer.Ui.GraphicCroppingSettingsPropertyGridEditor.Mode.Tooltip@]"
        '
        'CustomTopCropFld
        '
        Me.CustomTopCropFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.CustomTopCropFld.Location = New System.Drawing.Point(3, 33)
        Me.CustomTopCropFld.MaximumNumber = 10000
        Me.CustomTopCropFld.MinimumNumber = 0
        Me.CustomTopCropFld.Name = "CustomTopCropFld"
        Me.CustomTopCropFld.Size = New System.Drawing.Size(472, 23)
        Me.CustomTopCropFld.TabIndex = 1
        Me.CustomTopCropFld.Tag = "1"
        Me.CustomTopCropFld.Title = "[@Designer.Ui.GraphicCroppingSettingsPropertyGridEditor.CustomTopCrop.Title@]"
        Me.CustomTopCropFld.Tooltip = "[@Designer.Ui.GraphicCroppingSettingsPropertyGridEditor.CustomTopCrop.Tooltip@]"
        Me.CustomTopCropFld.Value = 0
        '
        'CustomBottomCropFld
        '
        Me.CustomBottomCropFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.CustomBottomCropFld.Location = New System.Drawing.Point(3, 62)
        Me.CustomBottomCropFld.MaximumNumber = 10000
        Me.CustomBottomCropFld.MinimumNumber = 0
        Me.CustomBottomCropFld.Name = "CustomBottomCropFld"
        Me.CustomBottomCropFld.Size = New System.Drawing.Size(472, 23)
        Me.CustomBottomCropFld.TabIndex = 2
        Me.CustomBottomCropFld.Tag = "2"
        Me.CustomBottomCropFld.Title = "[@Designer.Ui.GraphicCroppingSettingsPropertyGridEditor.CustomBottomCrop.Title@]"
        Me.CustomBottomCropFld.Tooltip = "[@Designer.Ui.GraphicCroppingSettingsPropertyGridEditor.CustomBottomCrop.Tooltip@" & _
    "]"
        Me.CustomBottomCropFld.Value = 0
        '
        'CustomLeftCropFld
        '
        Me.CustomLeftCropFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.CustomLeftCropFld.Location = New System.Drawing.Point(3, 91)
        Me.CustomLeftCropFld.MaximumNumber = 10000
        Me.CustomLeftCropFld.MinimumNumber = 0
        Me.CustomLeftCropFld.Name = "CustomLeftCropFld"
        Me.CustomLeftCropFld.Size = New System.Drawing.Size(472, 23)
        Me.CustomLeftCropFld.TabIndex = 3
        Me.CustomLeftCropFld.Tag = "3"
        Me.CustomLeftCropFld.Title = "[@Designer.Ui.GraphicCroppingSettingsPropertyGridEditor.CustomLeftCrop.Title@]"
        Me.CustomLeftCropFld.Tooltip = "[@Designer.Ui.GraphicCroppingSettingsPropertyGridEditor.CustomLeftCrop.Tooltip@]"
        Me.CustomLeftCropFld.Value = 0
        '
        'CustomRightCropFld
        '
        Me.CustomRightCropFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.CustomRightCropFld.Location = New System.Drawing.Point(3, 120)
        Me.CustomRightCropFld.MaximumNumber = 10000
        Me.CustomRightCropFld.MinimumNumber = 0
        Me.CustomRightCropFld.Name = "CustomRightCropFld"
        Me.CustomRightCropFld.Size = New System.Drawing.Size(472, 23)
        Me.CustomRightCropFld.TabIndex = 4
        Me.CustomRightCropFld.Tag = "4"
        Me.CustomRightCropFld.Title = "[@Designer.Ui.GraphicCroppingSettingsPropertyGridEditor.CustomRightCrop.Title@]"
        Me.CustomRightCropFld.Tooltip = "[@Designer.Ui.GraphicCroppingSettingsPropertyGridEditor.CustomRightCrop.Tooltip@]" & _
    ""
        Me.CustomRightCropFld.Value = 0
        '
        'GraphicCroppingSettingsPropertyGridEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.CustomRightCropFld)
        Me.Controls.Add(Me.CustomLeftCropFld)
        Me.Controls.Add(Me.CustomBottomCropFld)
        Me.Controls.Add(Me.CustomTopCropFld)
        Me.Controls.Add(Me.ModeFld)
        Me.Name = "GraphicCroppingSettingsPropertyGridEditor"
        Me.Size = New System.Drawing.Size(502, 165)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ModeFld As DropDownPropertyGridEditor
    Friend WithEvents CustomTopCropFld As NumberPropertyGridEditor
    Friend WithEvents CustomBottomCropFld As NumberPropertyGridEditor
    Friend WithEvents CustomLeftCropFld As NumberPropertyGridEditor
    Friend WithEvents CustomRightCropFld As NumberPropertyGridEditor

End Class
End Namespace
