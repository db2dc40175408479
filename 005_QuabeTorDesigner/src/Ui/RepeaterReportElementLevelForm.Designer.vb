Namespace Ui
Partial Class RepeaterReportElementLevelForm
    Inherits QuabeTor.Designer.Ui.EntityForm

    'Form overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RepeaterReportElementLevelForm))
        Me.DatasourceFieldLbl = New System.Windows.Forms.Label()
        Me.DatasourceFieldFld = New QuabeTor.Designer.Ui.DatasourceFieldField()
        Me.SortOrderLbl = New System.Windows.Forms.Label()
        Me.SortOrderFld = New QuabeTor.Designer.Ui.DropDownField()
        Me.FieldsToFilterLbl = New System.Windows.Forms.Label()
        Me.FieldsToFilterLst = New QuabeTor.Designer.Ui.DatasourceFieldsField()
        Me.SourceFld = New QuabeTor.Designer.Ui.DropDownField()
        Me.SourceLbl = New System.Windows.Forms.Label()
        Me.ValuesLbl = New System.Windows.Forms.Label()
        Me.ValuesFld = New QuabeTor.Designer.Ui.ExpressionField()
        Me.ValueNameFld = New QuabeTor.Designer.Ui.TextField()
        Me.ValueNameLbl = New System.Windows.Forms.Label()
        Me.DatasourceObjectFld = New QuabeTor.Designer.Ui.DatasourceObjectField()
        Me.DatasourceObjectLbl = New System.Windows.Forms.Label()
        Me.ValuesToFilterLbl = New System.Windows.Forms.Label()
        Me.ValuesToFilterFld = New QuabeTor.Designer.Ui.ExpressionField()
        Me.SuspendLayout()
        '
        'DatasourceFieldLbl
        '
        Me.DatasourceFieldLbl.AutoSize = True
        Me.DatasourceFieldLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DatasourceFieldLbl.Location = New System.Drawing.Point(23, 99)
        Me.DatasourceFieldLbl.Name = "DatasourceFieldLbl"
        Me.DatasourceFieldLbl.Size = New System.Drawing.Size(74, 17)
        Me.DatasourceFieldLbl.TabIndex = 10007
        Me.DatasourceFieldLbl.Text = "Datasource"
        '
        'DatasourceFieldFld
        '
        Me.DatasourceFieldFld.BackColor = System.Drawing.Color.Gainsboro
        Me.DatasourceFieldFld.Location = New System.Drawing.Point(124, 94)
        Me.DatasourceFieldFld.Name = "DatasourceFieldFld"
        Me.DatasourceFieldFld.Size = New System.Drawing.Size(481, 27)
        Me.DatasourceFieldFld.TabIndex = 2
        '
        'SortOrderLbl
        '
        Me.SortOrderLbl.AutoSize = True
        Me.SortOrderLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SortOrderLbl.Location = New System.Drawing.Point(23, 190)
        Me.SortOrderLbl.Name = "SortOrderLbl"
        Me.SortOrderLbl.Size = New System.Drawing.Size(74, 17)
        Me.SortOrderLbl.TabIndex = 10011
        Me.SortOrderLbl.Text = "Datasource"
        '
        'SortOrderFld
        '
        Me.SortOrderFld.BackColor = System.Drawing.Color.Gainsboro
        Me.SortOrderFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.SortOrderFld.Location = New System.Drawing.Point(124, 186)
        Me.SortOrderFld.Name = "SortOrderFld"
        Me.SortOrderFld.Size = New System.Drawing.Size(481, 27)
        Me.SortOrderFld.TabIndex = 3
        '
        'FieldsToFilterLbl
        '
        Me.FieldsToFilterLbl.AutoSize = True
        Me.FieldsToFilterLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FieldsToFilterLbl.Location = New System.Drawing.Point(23, 329)
        Me.FieldsToFilterLbl.Name = "FieldsToFilterLbl"
        Me.FieldsToFilterLbl.Size = New System.Drawing.Size(99, 17)
        Me.FieldsToFilterLbl.TabIndex = 10015
        Me.FieldsToFilterLbl.Text = "Fields To Filter#"
        '
        'FieldsToFilterLst
        '
        Me.FieldsToFilterLst.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.FieldsToFilterLst.Location = New System.Drawing.Point(124, 322)
        Me.FieldsToFilterLst.Name = "FieldsToFilterLst"
        Me.FieldsToFilterLst.Size = New System.Drawing.Size(481, 158)
        Me.FieldsToFilterLst.TabIndex = 4
        '
        'SourceFld
        '
        Me.SourceFld.BackColor = System.Drawing.Color.Gainsboro
        Me.SourceFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.SourceFld.Location = New System.Drawing.Point(124, 28)
        Me.SourceFld.Name = "SourceFld"
        Me.SourceFld.Size = New System.Drawing.Size(481, 27)
        Me.SourceFld.TabIndex = 0
        '
        'SourceLbl
        '
        Me.SourceLbl.AutoSize = True
        Me.SourceLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SourceLbl.Location = New System.Drawing.Point(23, 32)
        Me.SourceLbl.Name = "SourceLbl"
        Me.SourceLbl.Size = New System.Drawing.Size(48, 17)
        Me.SourceLbl.TabIndex = 0
        Me.SourceLbl.Text = "Source"
        '
        'ValuesLbl
        '
        Me.ValuesLbl.AutoSize = True
        Me.ValuesLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ValuesLbl.Location = New System.Drawing.Point(23, 61)
        Me.ValuesLbl.Name = "ValuesLbl"
        Me.ValuesLbl.Size = New System.Drawing.Size(45, 17)
        Me.ValuesLbl.TabIndex = 10020
        Me.ValuesLbl.Text = "Values"
        '
        'ValuesFld
        '
        Me.ValuesFld.BackColor = System.Drawing.Color.Gainsboro
        Me.ValuesFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.ValuesFld.Location = New System.Drawing.Point(124, 61)
        Me.ValuesFld.Name = "ValuesFld"
        Me.ValuesFld.Size = New System.Drawing.Size(341, 27)
        Me.ValuesFld.TabIndex = 1
        Me.ValuesFld.Value = Nothing
        '
        'ValueNameFld
        '
        Me.ValueNameFld.BackColor = System.Drawing.Color.Gainsboro
        Me.ValueNameFld.Location = New System.Drawing.Point(162, 235)
        Me.ValueNameFld.Name = "ValueNameFld"
        Me.ValueNameFld.Size = New System.Drawing.Size(443, 27)
        Me.ValueNameFld.TabIndex = 10021
        Me.ValueNameFld.Value = ""
        '
        'ValueNameLbl
        '
        Me.ValueNameLbl.AutoSize = True
        Me.ValueNameLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ValueNameLbl.Location = New System.Drawing.Point(23, 245)
        Me.ValueNameLbl.Name = "ValueNameLbl"
        Me.ValueNameLbl.Size = New System.Drawing.Size(78, 17)
        Me.ValueNameLbl.TabIndex = 10022
        Me.ValueNameLbl.Text = "Value Name"
        '
        'DatasourceObjectFld
        '
        Me.DatasourceObjectFld.BackColor = System.Drawing.Color.Gainsboro
        Me.DatasourceObjectFld.Location = New System.Drawing.Point(151, 127)
        Me.DatasourceObjectFld.Name = "DatasourceObjectFld"
        Me.DatasourceObjectFld.Size = New System.Drawing.Size(454, 33)
        Me.DatasourceObjectFld.TabIndex = 10023
        '
        'DatasourceObjectLbl
        '
        Me.DatasourceObjectLbl.AutoSize = True
        Me.DatasourceObjectLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DatasourceObjectLbl.Location = New System.Drawing.Point(23, 143)
        Me.DatasourceObjectLbl.Name = "DatasourceObjectLbl"
        Me.DatasourceObjectLbl.Size = New System.Drawing.Size(74, 17)
        Me.DatasourceObjectLbl.TabIndex = 10024
        Me.DatasourceObjectLbl.Text = "Datasource"
        '
        'ValuesToFilterLbl
        '
        Me.ValuesToFilterLbl.AutoSize = True
        Me.ValuesToFilterLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ValuesToFilterLbl.Location = New System.Drawing.Point(23, 495)
        Me.ValuesToFilterLbl.Name = "ValuesToFilterLbl"
        Me.ValuesToFilterLbl.Size = New System.Drawing.Size(103, 17)
        Me.ValuesToFilterLbl.TabIndex = 10026
        Me.ValuesToFilterLbl.Text = "Values To Filter#"
        '
        'ValuesToFilterFld
        '
        Me.ValuesToFilterFld.BackColor = System.Drawing.Color.Gainsboro
        Me.ValuesToFilterFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.RepeatedFilterValues
        Me.ValuesToFilterFld.Location = New System.Drawing.Point(162, 495)
        Me.ValuesToFilterFld.Name = "ValuesToFilterFld"
        Me.ValuesToFilterFld.Size = New System.Drawing.Size(443, 27)
        Me.ValuesToFilterFld.TabIndex = 10025
        Me.ValuesToFilterFld.Value = Nothing
        '
        'RepeaterReportElementLevelForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(634, 591)
        Me.Controls.Add(Me.ValuesToFilterLbl)
        Me.Controls.Add(Me.ValuesToFilterFld)
        Me.Controls.Add(Me.DatasourceObjectLbl)
        Me.Controls.Add(Me.DatasourceObjectFld)
        Me.Controls.Add(Me.ValueNameLbl)
        Me.Controls.Add(Me.ValueNameFld)
        Me.Controls.Add(Me.ValuesLbl)
        Me.Controls.Add(Me.ValuesFld)
        Me.Controls.Add(Me.SourceFld)
        Me.Controls.Add(Me.SourceLbl)
        Me.Controls.Add(Me.FieldsToFilterLst)
        Me.Controls.Add(Me.FieldsToFilterLbl)
        Me.Controls.Add(Me.SortOrderFld)
        Me.Controls.Add(Me.SortOrderLbl)
        Me.Controls.Add(Me.DatasourceFieldFld)
        Me.Controls.Add(Me.DatasourceFieldLbl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "RepeaterReportElementLevelForm"
        Me.Text = "ActivateDatasourceBookmarkActionForm"
        Me.Controls.SetChildIndex(Me.DatasourceFieldLbl, 0)
        Me.Controls.SetChildIndex(Me.DatasourceFieldFld, 0)
        Me.Controls.SetChildIndex(Me.SortOrderLbl, 0)
        Me.Controls.SetChildIndex(Me.SortOrderFld, 0)
        Me.Controls.SetChildIndex(Me.FieldsToFilterLbl, 0)
        Me.Controls.SetChildIndex(Me.FieldsToFilterLst, 0)
        Me.Controls.SetChildIndex(Me.SourceLbl, 0)
        Me.Controls.SetChildIndex(Me.SourceFld, 0)
        Me.Controls.SetChildIndex(Me.ValuesFld, 0)
        Me.Controls.SetChildIndex(Me.ValuesLbl, 0)
        Me.Controls.SetChildIndex(Me.ValueNameFld, 0)
        Me.Controls.SetChildIndex(Me.ValueNameLbl, 0)
        Me.Controls.SetChildIndex(Me.DatasourceObjectFld, 0)
        Me.Controls.SetChildIndex(Me.DatasourceObjectLbl, 0)
        Me.Controls.SetChildIndex(Me.ValuesToFilterFld, 0)
        Me.Controls.SetChildIndex(Me.ValuesToFilterLbl, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents DatasourceFieldLbl As Label
    Friend WithEvents DatasourceFieldFld As DatasourceFieldField
    Friend WithEvents SortOrderLbl As Label
    Friend WithEvents SortOrderFld As DropDownField
    Friend WithEvents FieldsToFilterLbl As Label
    Friend WithEvents FieldsToFilterLst As DatasourceFieldsField
    Friend WithEvents SourceFld As DropDownField
    Friend WithEvents SourceLbl As Label
    Friend WithEvents ValuesLbl As Label
    Friend WithEvents ValuesFld As ExpressionField
    Friend WithEvents ValueNameFld As TextField
    Friend WithEvents ValueNameLbl As Label
    Friend WithEvents DatasourceObjectFld As DatasourceObjectField
    Friend WithEvents DatasourceObjectLbl As Label
    Friend WithEvents ValuesToFilterLbl As Label
    Friend WithEvents ValuesToFilterFld As ExpressionField
End Class
End Namespace
