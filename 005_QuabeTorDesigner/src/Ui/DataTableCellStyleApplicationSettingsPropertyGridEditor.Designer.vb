Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class DataTableCellStyleApplicationSettingsPropertyGridEditor
    Inherits StackedPropertyGridEditor

    'UserControl esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ApplicationModeFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.EditCustomStyleEdt = New QuabeTor.Designer.Ui.ButtonPropertyGridEditor()
        Me.GlobalStyleFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.SuspendLayout()
        '
        'ApplicationModeFld
        '
        Me.ApplicationModeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ApplicationModeFld.Location = New System.Drawing.Point(0, 3)
        Me.ApplicationModeFld.Name = "ApplicationModeFld"
        Me.ApplicationModeFld.Size = New System.Drawing.Size(460, 27)
        Me.ApplicationModeFld.TabIndex = 0
        Me.ApplicationModeFld.Title = "[@Designer.Ui.DataTableCellStyleApplicationSettingsPropertyGridEditor..Title@]"
        Me.ApplicationModeFld.Tooltip = ""
        '
        'EditCustomStyleEdt
        '
        Me.EditCustomStyleEdt.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.EditCustomStyleEdt.Location = New System.Drawing.Point(3, 36)
        Me.EditCustomStyleEdt.Name = "EditCustomStyleEdt"
        Me.EditCustomStyleEdt.Size = New System.Drawing.Size(496, 24)
        Me.EditCustomStyleEdt.TabIndex = 1
        '
        'GlobalStyleFld
        '
        Me.GlobalStyleFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GlobalStyleFld.Location = New System.Drawing.Point(12, 66)
        Me.GlobalStyleFld.Name = "GlobalStyleFld"
        Me.GlobalStyleFld.Size = New System.Drawing.Size(460, 27)
        Me.GlobalStyleFld.TabIndex = 2
        Me.GlobalStyleFld.Title = ""
        Me.GlobalStyleFld.Tooltip = ""
        '
        'DataTableCellStyleApplicationSettingsPropertyGridEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GlobalStyleFld)
        Me.Controls.Add(Me.EditCustomStyleEdt)
        Me.Controls.Add(Me.ApplicationModeFld)
        Me.Name = "DataTableCellStyleApplicationSettingsPropertyGridEditor"
        Me.Size = New System.Drawing.Size(502, 455)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ApplicationModeFld As DropDownPropertyGridEditor
    Friend WithEvents EditCustomStyleEdt As ButtonPropertyGridEditor
    Friend WithEvents GlobalStyleFld As DropDownPropertyGridEditor
End Class
End Namespace
