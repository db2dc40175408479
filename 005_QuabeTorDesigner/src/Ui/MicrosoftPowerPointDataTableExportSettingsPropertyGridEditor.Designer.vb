Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Data
Imports QuabeTor.Interop

Namespace Ui
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class MicrosoftPowerPointDataTableExportSettingsPropertyGridEditor
        Inherits StackedPropertyGridEditor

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
            Me.InsertionModeFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
            Me.ExistingTableInsertionModeFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
            Me.MsoChartSettingsFld = New QuabeTor.Designer.Ui.MsoChartSettingsPropertyGridEditor()
            Me.SuspendLayout()
            '
            'InsertionModeFld
            '
            Me.InsertionModeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.InsertionModeFld.Location = New System.Drawing.Point(0, 3)
            Me.InsertionModeFld.Name = "InsertionModeFld"
            Me.InsertionModeFld.Size = New System.Drawing.Size(499, 26)
            Me.InsertionModeFld.TabIndex = 0
            Me.InsertionModeFld.Title = "[@Designer.Ui.MicrosoftPowerPointDataTableExportSettingsPropertyGridEditor.Inser" &
    "tionMode.Title@]"
            Me.InsertionModeFld.Tooltip = "[@Designer.Ui.MicrosoftPowerPointDataTableExportSettingsPropertyGridEditor.Inser" &
    "tionMode.Tooltip@]"
            '
            'ExistingTableInsertionModeFld
            '
            Me.ExistingTableInsertionModeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.ExistingTableInsertionModeFld.Location = New System.Drawing.Point(3, 131)
            Me.ExistingTableInsertionModeFld.Name = "ExistingTableInsertionModeFld"
            Me.ExistingTableInsertionModeFld.Size = New System.Drawing.Size(483, 26)
            Me.ExistingTableInsertionModeFld.TabIndex = 4
            Me.ExistingTableInsertionModeFld.Title = "[@Designer.Ui.MicrosoftPowerPointDataTableExportSettingsPropertyGridEditor.Exist" &
    "ingTableInsertionMode.Title@]"
            Me.ExistingTableInsertionModeFld.Tooltip = "[@Designer.Ui.MicrosoftPowerPointDataTableExportSettingsPropertyGridEditor.Exist" &
    "ingTableInsertionMode.Tooltip@]"
            '
            'MsoChartSettingsFld
            '
            Me.MsoChartSettingsFld.Location = New System.Drawing.Point(6, 35)
            Me.MsoChartSettingsFld.Name = "MsoChartSettingsFld"
            Me.MsoChartSettingsFld.Size = New System.Drawing.Size(502, 90)
            Me.MsoChartSettingsFld.TabIndex = 5
            '
            'MicrosoftPowerPointDataTableExportSettingsPropertyGridEditor
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.Controls.Add(Me.MsoChartSettingsFld)
            Me.Controls.Add(Me.ExistingTableInsertionModeFld)
            Me.Controls.Add(Me.InsertionModeFld)
            Me.Name = "MicrosoftPowerPointDataTableExportSettingsPropertyGridEditor"
            Me.Size = New System.Drawing.Size(502, 255)
            Me.ResumeLayout(False)

        End Sub
        Friend WithEvents InsertionModeFld As DropDownPropertyGridEditor
        Friend WithEvents ExistingTableInsertionModeFld As DropDownPropertyGridEditor
        Friend WithEvents MsoChartSettingsFld As MsoChartSettingsPropertyGridEditor
    End Class

End Namespace
