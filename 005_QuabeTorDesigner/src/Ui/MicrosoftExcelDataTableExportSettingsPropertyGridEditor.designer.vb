Imports QuabeTor.Interop

Namespace Ui
	<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
	Partial Class MicrosoftExcelDataTableExportSettingsPropertyGridEditor
		Inherits StackedPropertyGridEditor

		'Component overrides dispose to clean up the component list.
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

		'Required by the Component Designer
		Private components As System.ComponentModel.IContainer

		'NOTE: The following procedure is required by the Component Designer
		'It can be modified using the Component Designer.
		'Do not modify it using the code editor.
		<System.Diagnostics.DebuggerStepThrough()> _
		Private Sub InitializeComponent()
            Me.InsertionModeFld = New DropDownPropertyGridEditor()
            Me.DeleteRowBelowFld = New CheckboxPropertyGridEditor()
            Me.RowInsertionModeFld = New DropDownPropertyGridEditor()
            Me.MsoChartSettingsFld = New MsoChartSettingsPropertyGridEditor()
            Me.CreateHeaderFilterFld = New CheckboxPropertyGridEditor()
            Me.DeleteRowAboveFld = New CheckboxPropertyGridEditor()
            Me.InterpretTextAsHtmlFld = New CheckboxPropertyGridEditor()
            Me.SynchronizeCellInsertionFld = New CheckboxPropertyGridEditor()
            Me.SuspendLayout()
            '
            'InsertionModeFld
            '
            Me.InsertionModeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.InsertionModeFld.Location = New System.Drawing.Point(0, 3)
            Me.InsertionModeFld.Name = "InsertionModeFld"
            Me.InsertionModeFld.Size = New System.Drawing.Size(499, 26)
            Me.InsertionModeFld.TabIndex = 0
            Me.InsertionModeFld.Title = "[@Designer.Ui.MicrosoftExcelDataTableExportSettingsPropertyGridEditor.InsertionMo" &
                "de.Title@]"
            Me.InsertionModeFld.Tooltip = "[@Designer.Ui.MicrosoftExcelDataTableExportSettingsPropertyGridEditor.InsertionMo" &
                "de.Tooltip@]"
            '
            'DeleteRowBelowFld
            '
            Me.DeleteRowBelowFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.DeleteRowBelowFld.Location = New System.Drawing.Point(-3, 205)
            Me.DeleteRowBelowFld.Name = "DeleteRowBelowFld"
            Me.DeleteRowBelowFld.Size = New System.Drawing.Size(502, 24)
            Me.DeleteRowBelowFld.TabIndex = 8
            Me.DeleteRowBelowFld.Title = "[@Designer.Ui.MicrosoftExcelDataTableExportSettingsPropertyGridEditor.DeleteRowBe" &
                "low.Title@]"
            Me.DeleteRowBelowFld.Tooltip = "[@Designer.Ui.MicrosoftExcelDataTableExportSettingsPropertyGridEditor.DeleteRowBe" &
                "low.Tooltip@]"
            Me.DeleteRowBelowFld.Value = False
            '
            'RowInsertionModeFld
            '
            Me.RowInsertionModeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.RowInsertionModeFld.Location = New System.Drawing.Point(3, 131)
            Me.RowInsertionModeFld.Name = "RowInsertionModeFld"
            Me.RowInsertionModeFld.Size = New System.Drawing.Size(483, 26)
            Me.RowInsertionModeFld.TabIndex = 4
            Me.RowInsertionModeFld.Title = "[@Designer.Ui.MicrosoftExcelDataTableExportSettingsPropertyGridEditor.RowInsertio" &
                "nMode.Title@]"
            Me.RowInsertionModeFld.Tooltip = "[@Designer.Ui.MicrosoftExcelDataTableExportSettingsPropertyGridEditor.RowInsertio" &
                "nMode.Tooltip@]"
            '
            'MsoChartSettingsFld
            '
            Me.MsoChartSettingsFld.Location = New System.Drawing.Point(6, 35)
            Me.MsoChartSettingsFld.Name = "MsoChartSettingsFld"
            Me.MsoChartSettingsFld.Size = New System.Drawing.Size(502, 90)
            Me.MsoChartSettingsFld.TabIndex = 5
            '
            'CreateHeaderFilterFld
            '
            Me.CreateHeaderFilterFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.CreateHeaderFilterFld.Location = New System.Drawing.Point(0, 235)
            Me.CreateHeaderFilterFld.Name = "CreateHeaderFilterFld"
            Me.CreateHeaderFilterFld.Size = New System.Drawing.Size(502, 24)
            Me.CreateHeaderFilterFld.TabIndex = 9
            Me.CreateHeaderFilterFld.Title = "[@Designer.Ui.MicrosoftExcelDataTableExportSettingsPropertyGridEditor.CreateHead" &
                "erFilter.Title@]"
            Me.CreateHeaderFilterFld.Tooltip = "[@Designer.Ui.MicrosoftExcelDataTableExportSettingsPropertyGridEditor.CreateHead" &
                "erFilter.Tooltip@]"
            Me.CreateHeaderFilterFld.Value = False
            '
            'DeleteRowAboveFld
            '
            Me.DeleteRowAboveFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.DeleteRowAboveFld.Location = New System.Drawing.Point(-3, 175)
            Me.DeleteRowAboveFld.Name = "DeleteRowAboveFld"
            Me.DeleteRowAboveFld.Size = New System.Drawing.Size(502, 24)
            Me.DeleteRowAboveFld.TabIndex = 7
            Me.DeleteRowAboveFld.Title = "[@Designer.Ui.MicrosoftExcelDataTableExportSettingsPropertyGridEditor.DeleteRowAb" &
                "ove.Title@]"
            Me.DeleteRowAboveFld.Tooltip = "[@Designer.Ui.MicrosoftExcelDataTableExportSettingsPropertyGridEditor.DeleteRowAb" &
                "ove.Tooltip@]"
            Me.DeleteRowAboveFld.Value = False
            '
            'InterpretTextAsHtmlFld
            '
            Me.InterpretTextAsHtmlFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.InterpretTextAsHtmlFld.Location = New System.Drawing.Point(-3, 290)
            Me.InterpretTextAsHtmlFld.Name = "InterpretTextAsHtmlFld"
            Me.InterpretTextAsHtmlFld.Size = New System.Drawing.Size(502, 24)
            Me.InterpretTextAsHtmlFld.TabIndex = 11
            Me.InterpretTextAsHtmlFld.Title = "[@Designer.Ui.MicrosoftExcelDataTableExportSettingsPropertyGridEditor.InterpretT" &
                "extAsHtml.Title@]"
            Me.InterpretTextAsHtmlFld.Tooltip = "[@Designer.Ui.MicrosoftExcelDataTableExportSettingsPropertyGridEditor.InterpretT" &
                "extAsHtml.Tooltip@]"
            Me.InterpretTextAsHtmlFld.Value = False
            '
            'SynchronizeCellInsertionFld
            '
            Me.SynchronizeCellInsertionFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.SynchronizeCellInsertionFld.Location = New System.Drawing.Point(0, 265)
            Me.SynchronizeCellInsertionFld.Name = "SynchronizeCellInsertionFld"
            Me.SynchronizeCellInsertionFld.Size = New System.Drawing.Size(502, 24)
            Me.SynchronizeCellInsertionFld.TabIndex = 10
            Me.SynchronizeCellInsertionFld.Title = "[@Designer.Ui.MicrosoftExcelDataTableExportSettingsPropertyGridEditor.Synchroniz" &
                "eCellInsertion.Title@]"
            Me.SynchronizeCellInsertionFld.Tooltip = "[@Designer.Ui.MicrosoftExcelDataTableExportSettingsPropertyGridEditor.Synchroniz" &
                "eCellInsertion.Tooltip@]"
            Me.SynchronizeCellInsertionFld.Value = False
            '
            'MicrosoftExcelDataTableExportSettingsPropertyGridEditor
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.Controls.Add(Me.SynchronizeCellInsertionFld)
            Me.Controls.Add(Me.InterpretTextAsHtmlFld)
            Me.Controls.Add(Me.DeleteRowAboveFld)
            Me.Controls.Add(Me.CreateHeaderFilterFld)
            Me.Controls.Add(Me.MsoChartSettingsFld)
            Me.Controls.Add(Me.RowInsertionModeFld)
            Me.Controls.Add(Me.DeleteRowBelowFld)
            Me.Controls.Add(Me.InsertionModeFld)
            Me.Name = "MicrosoftExcelDataTableExportSettingsPropertyGridEditor"
            Me.Size = New System.Drawing.Size(502, 358)
            Me.ResumeLayout(False)

		End Sub
        Friend WithEvents InsertionModeFld As DropDownPropertyGridEditor
        Friend WithEvents DeleteRowBelowFld As CheckboxPropertyGridEditor
        Friend WithEvents RowInsertionModeFld As DropDownPropertyGridEditor
        Friend WithEvents MsoChartSettingsFld As MsoChartSettingsPropertyGridEditor
        Friend WithEvents CreateHeaderFilterFld As CheckboxPropertyGridEditor
        Friend WithEvents DeleteRowAboveFld As CheckboxPropertyGridEditor
        Friend WithEvents InterpretTextAsHtmlFld As CheckboxPropertyGridEditor
        Friend WithEvents SynchronizeCellInsertionFld As CheckboxPropertyGridEditor
    End Class
End Namespace
