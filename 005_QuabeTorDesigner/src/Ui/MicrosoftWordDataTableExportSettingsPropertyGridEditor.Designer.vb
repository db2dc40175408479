Imports QuabeTor.Interop
Imports QuabeTor.Designer.Runtime

Namespace Ui

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MicrosoftWordDataTableExportSettingsPropertyGridEditor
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
        Me.InsertionModeFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.KeepRowsOnSamePageFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.FitToAvailableWidthFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.RepeatHeaderRowsOnPageBreakFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.ExistingTableInsertionModeFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.MsoChartSettingsFld = New QuabeTor.Designer.Ui.MsoChartSettingsPropertyGridEditor()
        Me.InterpretTextAsHtmlFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.SuspendLayout()
        '
        'InsertionModeFld
        '
        Me.InsertionModeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.InsertionModeFld.Location = New System.Drawing.Point(0, 3)
        Me.InsertionModeFld.Name = "InsertionModeFld"
        Me.InsertionModeFld.Size = New System.Drawing.Size(499, 26)
        Me.InsertionModeFld.TabIndex = 0
        Me.InsertionModeFld.Title = "[@Designer.Ui.MicrosoftWordDataTableExportSettingsPropertyGridEditor.InsertionMo" &
    "de.Title@]"
        Me.InsertionModeFld.Tooltip = "[@Designer.Ui.MicrosoftWordDataTableExportSettingsPropertyGridEditor.InsertionMo" &
    "de.Tooltip@]"
        '
        'KeepRowsOnSamePageFld
        '
        Me.KeepRowsOnSamePageFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.KeepRowsOnSamePageFld.Location = New System.Drawing.Point(0, 131)
        Me.KeepRowsOnSamePageFld.Name = "KeepRowsOnSamePageFld"
        Me.KeepRowsOnSamePageFld.Size = New System.Drawing.Size(502, 24)
        Me.KeepRowsOnSamePageFld.TabIndex = 1
        Me.KeepRowsOnSamePageFld.Title = "[@Designer.Ui.MicrosoftWordDataTableExportSettingsPropertyGridEditor.KeepRowsOnS" &
    "amePage.Title@]"
        Me.KeepRowsOnSamePageFld.Tooltip = "[@Designer.Ui.MicrosoftWordDataTableExportSettingsPropertyGridEditor.KeepRowsOnS" &
    "amePage.Tooltip@]"
        Me.KeepRowsOnSamePageFld.Value = False
        '
        'FitToAvailableWidthFld
        '
        Me.FitToAvailableWidthFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.FitToAvailableWidthFld.Location = New System.Drawing.Point(3, 161)
        Me.FitToAvailableWidthFld.Name = "FitToAvailableWidthFld"
        Me.FitToAvailableWidthFld.Size = New System.Drawing.Size(502, 24)
        Me.FitToAvailableWidthFld.TabIndex = 2
        Me.FitToAvailableWidthFld.Title = "[@Designer.Ui.MicrosoftWordDataTableExportSettingsPropertyGridEditor.FitToAvaila" &
    "bleWidth.Title@]"
        Me.FitToAvailableWidthFld.Tooltip = "[@Designer.Ui.MicrosoftWordDataTableExportSettingsPropertyGridEditor.FitToAvaila" &
    "bleWidth.Tooltip@]"
        Me.FitToAvailableWidthFld.Value = False
        '
        'RepeatHeaderRowsOnPageBreakFld
        '
        Me.RepeatHeaderRowsOnPageBreakFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.RepeatHeaderRowsOnPageBreakFld.Location = New System.Drawing.Point(6, 191)
        Me.RepeatHeaderRowsOnPageBreakFld.Name = "RepeatHeaderRowsOnPageBreakFld"
        Me.RepeatHeaderRowsOnPageBreakFld.Size = New System.Drawing.Size(502, 24)
        Me.RepeatHeaderRowsOnPageBreakFld.TabIndex = 3
        Me.RepeatHeaderRowsOnPageBreakFld.Title = "[@Designer.Ui.MicrosoftWordDataTableExportSettingsPropertyGridEditor.RepeatHeader" &
    "RowsOnPageBreak.Title@]"
        Me.RepeatHeaderRowsOnPageBreakFld.Tooltip = "[@Designer.Ui.MicrosoftWordDataTableExportSettingsPropertyGridEditor.RepeatHeader" &
    "RowsOnPageBreak.Tooltip@]"
        Me.RepeatHeaderRowsOnPageBreakFld.Value = False
        '
        'ExistingTableInsertionModeFld
        '
        Me.ExistingTableInsertionModeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ExistingTableInsertionModeFld.Location = New System.Drawing.Point(6, 221)
        Me.ExistingTableInsertionModeFld.Name = "ExistingTableInsertionModeFld"
        Me.ExistingTableInsertionModeFld.Size = New System.Drawing.Size(483, 26)
        Me.ExistingTableInsertionModeFld.TabIndex = 4
        Me.ExistingTableInsertionModeFld.Title = "[@Designer.Ui.MicrosoftWordDataTableExportSettingsPropertyGridEditor.ExistingTab" &
    "leInsertionMode.Title@]"
        Me.ExistingTableInsertionModeFld.Tooltip = "[@Designer.Ui.MicrosoftWordDataTableExportSettingsPropertyGridEditor.ExistingTab" &
    "leInsertionMode.Tooltip@]"
        '
        'MsoChartSettingsFld
        '
        Me.MsoChartSettingsFld.Location = New System.Drawing.Point(6, 35)
        Me.MsoChartSettingsFld.Name = "MsoChartSettingsFld"
        Me.MsoChartSettingsFld.Size = New System.Drawing.Size(502, 90)
        Me.MsoChartSettingsFld.TabIndex = 5
        '
        'InterpretTextAsHtmlFld
        '
        Me.InterpretTextAsHtmlFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.InterpretTextAsHtmlFld.Location = New System.Drawing.Point(0, 253)
        Me.InterpretTextAsHtmlFld.Name = "InterpretTextAsHtmlFld"
        Me.InterpretTextAsHtmlFld.Size = New System.Drawing.Size(502, 24)
        Me.InterpretTextAsHtmlFld.TabIndex = 6
        Me.InterpretTextAsHtmlFld.Title = "[@Designer.Ui.MicrosoftWordDataTableExportSettingsPropertyGridEditor.InterpretTe" &
    "xtAsHtml.Title@]"
        Me.InterpretTextAsHtmlFld.Tooltip = "[@Designer.Ui.MicrosoftWordDataTableExportSettingsPropertyGridEditor.InterpretTe" &
    "xtAsHtml.Tooltip@]"
        Me.InterpretTextAsHtmlFld.Value = False
        '
        'MicrosoftWordDataTableExportSettingsPropertyGridEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.InterpretTextAsHtmlFld)
        Me.Controls.Add(Me.MsoChartSettingsFld)
        Me.Controls.Add(Me.ExistingTableInsertionModeFld)
        Me.Controls.Add(Me.RepeatHeaderRowsOnPageBreakFld)
        Me.Controls.Add(Me.FitToAvailableWidthFld)
        Me.Controls.Add(Me.KeepRowsOnSamePageFld)
        Me.Controls.Add(Me.InsertionModeFld)
        Me.Name = "MicrosoftWordDataTableExportSettingsPropertyGridEditor"
        Me.Size = New System.Drawing.Size(502, 288)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents InsertionModeFld As DropDownPropertyGridEditor
    Friend WithEvents KeepRowsOnSamePageFld As CheckboxPropertyGridEditor
    Friend WithEvents FitToAvailableWidthFld As CheckboxPropertyGridEditor
    Friend WithEvents RepeatHeaderRowsOnPageBreakFld As CheckboxPropertyGridEditor
    Friend WithEvents ExistingTableInsertionModeFld As DropDownPropertyGridEditor
    Friend WithEvents MsoChartSettingsFld As MsoChartSettingsPropertyGridEditor
    Friend WithEvents InterpretTextAsHtmlFld As CheckboxPropertyGridEditor
End Class
End Namespace
