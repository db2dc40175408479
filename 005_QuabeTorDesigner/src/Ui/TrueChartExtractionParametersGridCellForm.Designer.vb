Namespace Ui
Partial Class TrueChartExtractionParametersGridCellForm
    Inherits EntityForm

    'Форма переопределяет dispose для очистки списка компонентов.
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

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TrueChartExtractionParametersGridCellForm))
        Me.SubChartIdLbl = New System.Windows.Forms.Label()
        Me.SubChartIdFld = New QuabeTor.Designer.Ui.TextField()
        Me.IsEmptyFld = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'SubChartIdLbl
        '
        Me.SubChartIdLbl.AutoSize = True
        Me.SubChartIdLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SubChartIdLbl.Location = New System.Drawing.Point(19, 49)
        Me.SubChartIdLbl.Name = "SubChartIdLbl"
        Me.SubChartIdLbl.Size = New System.Drawing.Size(43, 17)
        Me.SubChartIdLbl.TabIndex = 10007
        Me.SubChartIdLbl.Text = "Name"
        '
        'SubChartIdFld
        '
        Me.SubChartIdFld.BackColor = System.Drawing.Color.Gainsboro
        Me.SubChartIdFld.Location = New System.Drawing.Point(120, 44)
        Me.SubChartIdFld.Name = "SubChartIdFld"
        Me.SubChartIdFld.Size = New System.Drawing.Size(332, 27)
        Me.SubChartIdFld.TabIndex = 0
        Me.SubChartIdFld.Value = ""
        '
        'IsEmptyFld
        '
        Me.IsEmptyFld.AutoSize = True
        Me.IsEmptyFld.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.IsEmptyFld.ForeColor = System.Drawing.SystemColors.ControlText
        Me.IsEmptyFld.Location = New System.Drawing.Point(22, 12)
        Me.IsEmptyFld.Name = "IsEmptyFld"
        Me.IsEmptyFld.Size = New System.Drawing.Size(91, 21)
        Me.IsEmptyFld.TabIndex = 10010
        Me.IsEmptyFld.Text = "Invert Filter"
        Me.IsEmptyFld.UseVisualStyleBackColor = True
        '
        'TrueChartExtractionParametersGridCellForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(965, 428)
        Me.Controls.Add(Me.IsEmptyFld)
        Me.Controls.Add(Me.SubChartIdFld)
        Me.Controls.Add(Me.SubChartIdLbl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "TrueChartExtractionParametersGridCellForm"
        Me.Text = "ActivateDatasourceBookmarkActionForm"
        Me.Controls.SetChildIndex(Me.SubChartIdLbl, 0)
        Me.Controls.SetChildIndex(Me.SubChartIdFld, 0)
        Me.Controls.SetChildIndex(Me.IsEmptyFld, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#Region "--- FIELDS ---"

    Friend WithEvents SubChartIdLbl As Label
    Friend WithEvents SubChartIdFld As TextField
    Friend WithEvents IsEmptyFld As CheckBox

#End Region
End Class
End Namespace
