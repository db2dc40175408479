Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ParameterInputFieldSpecificationPropertyGridEditor
    Inherits StackedPropertyGridEditor

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.TypeFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.DisplayIndexFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor()
        Me.AllowMultipleValuesFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.ExpressionSourceTypeFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.ValueTableFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.CustomExpressionsFld = New QuabeTor.Designer.Ui.ExpressionsPropertyGridEditor()
        Me.AllowToSpecifyTimeFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.HiddenFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.SuspendLayout()
        '
        'TypeFld
        '
        Me.TypeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.TypeFld.Location = New System.Drawing.Point(0, 3)
        Me.TypeFld.Name = "TypeFld"
        Me.TypeFld.Size = New System.Drawing.Size(460, 27)
        Me.TypeFld.TabIndex = 0
        Me.TypeFld.Title = "[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.Type.Title@]"
        Me.TypeFld.Tooltip = "[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.Type.Tooltip@]"
        '
        'DisplayIndexFld
        '
        Me.DisplayIndexFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.DisplayIndexFld.Location = New System.Drawing.Point(3, 36)
        Me.DisplayIndexFld.MaximumNumber = 100
        Me.DisplayIndexFld.MinimumNumber = 0
        Me.DisplayIndexFld.Name = "DisplayIndexFld"
        Me.DisplayIndexFld.Size = New System.Drawing.Size(472, 23)
        Me.DisplayIndexFld.TabIndex = 1
        Me.DisplayIndexFld.Title = "[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.DisplayIndex.Tit" &
    "le@]"
        Me.DisplayIndexFld.Tooltip = "[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.DisplayIndex.Too" &
    "ltip@]"
        Me.DisplayIndexFld.Value = 0
        '
        'AllowMultipleValuesFld
        '
        Me.AllowMultipleValuesFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.AllowMultipleValuesFld.Location = New System.Drawing.Point(3, 93)
        Me.AllowMultipleValuesFld.Name = "AllowMultipleValuesFld"
        Me.AllowMultipleValuesFld.Size = New System.Drawing.Size(502, 24)
        Me.AllowMultipleValuesFld.TabIndex = 3
        Me.AllowMultipleValuesFld.Title = "[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.AllowMultipleVal" &
    "ues.Title@]"
        Me.AllowMultipleValuesFld.Tooltip = "[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.AllowMultipleVal" &
    "ues.Tooltip@]"
        Me.AllowMultipleValuesFld.Value = False
        '
        'ExpressionSourceTypeFld
        '
        Me.ExpressionSourceTypeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ExpressionSourceTypeFld.Location = New System.Drawing.Point(0, 123)
        Me.ExpressionSourceTypeFld.Name = "ExpressionSourceTypeFld"
        Me.ExpressionSourceTypeFld.Size = New System.Drawing.Size(460, 27)
        Me.ExpressionSourceTypeFld.TabIndex = 4
        Me.ExpressionSourceTypeFld.Title = "[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.ExpressionSource" &
    "Type.Title@]"
        Me.ExpressionSourceTypeFld.Tooltip = "[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.ExpressionSource" &
    "Type.Tooltip@]"
        '
        'ValueTableFld
        '
        Me.ValueTableFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ValueTableFld.Location = New System.Drawing.Point(3, 156)
        Me.ValueTableFld.Name = "ValueTableFld"
        Me.ValueTableFld.Size = New System.Drawing.Size(460, 27)
        Me.ValueTableFld.TabIndex = 5
        Me.ValueTableFld.Title = "[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.ValueTable.Title" &
    "@]"
        Me.ValueTableFld.Tooltip = "[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.ValueTable.Toolt" &
    "ip@]"
        '
        'CustomExpressionsFld
        '
        Me.CustomExpressionsFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.HubInputFieldCustomValue
        Me.CustomExpressionsFld.Location = New System.Drawing.Point(3, 199)
        Me.CustomExpressionsFld.Name = "CustomExpressionsFld"
        Me.CustomExpressionsFld.Size = New System.Drawing.Size(502, 241)
        Me.CustomExpressionsFld.TabIndex = 6
        '
        'AllowToSpecifyTimeFld
        '
        Me.AllowToSpecifyTimeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.AllowToSpecifyTimeFld.Location = New System.Drawing.Point(3, 446)
        Me.AllowToSpecifyTimeFld.Name = "AllowToSpecifyTimeFld"
        Me.AllowToSpecifyTimeFld.Size = New System.Drawing.Size(502, 24)
        Me.AllowToSpecifyTimeFld.TabIndex = 7
        Me.AllowToSpecifyTimeFld.Title = "[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.AllowToSpecifyTi" &
    "me.Title@]"
        Me.AllowToSpecifyTimeFld.Tooltip = "[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.AllowToSpecifyTi" &
    "me.Tooltip@]"
        Me.AllowToSpecifyTimeFld.Value = False
        '
        'HiddenFld
        '
        Me.HiddenFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.HiddenFld.Location = New System.Drawing.Point(3, 63)
        Me.HiddenFld.Name = "HiddenFld"
        Me.HiddenFld.Size = New System.Drawing.Size(502, 24)
        Me.HiddenFld.TabIndex = 2
        Me.HiddenFld.Title = "[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.Hidden.Title@]"
        Me.HiddenFld.Tooltip = "[@Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor.Hidden.Tooltip@]"
        Me.HiddenFld.Value = False
        '
        'ParameterInputFieldSpecificationPropertyGridEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.HiddenFld)
        Me.Controls.Add(Me.AllowToSpecifyTimeFld)
        Me.Controls.Add(Me.CustomExpressionsFld)
        Me.Controls.Add(Me.ValueTableFld)
        Me.Controls.Add(Me.ExpressionSourceTypeFld)
        Me.Controls.Add(Me.AllowMultipleValuesFld)
        Me.Controls.Add(Me.DisplayIndexFld)
        Me.Controls.Add(Me.TypeFld)
        Me.Name = "ParameterInputFieldSpecificationPropertyGridEditor"
        Me.Size = New System.Drawing.Size(502, 493)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TypeFld As DropDownPropertyGridEditor
    Friend WithEvents DisplayIndexFld As NumberPropertyGridEditor
    Friend WithEvents AllowMultipleValuesFld As CheckboxPropertyGridEditor
    Friend WithEvents ExpressionSourceTypeFld As DropDownPropertyGridEditor
    Friend WithEvents ValueTableFld As DropDownPropertyGridEditor
    Friend WithEvents CustomExpressionsFld As ExpressionsPropertyGridEditor
    Friend WithEvents AllowToSpecifyTimeFld As CheckboxPropertyGridEditor
    Friend WithEvents HiddenFld As CheckboxPropertyGridEditor
End Class
End Namespace
