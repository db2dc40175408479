Imports System.ComponentModel
Imports QuabeTor.Designer.Data
Imports QuabeTor.Interop


Namespace Ui
	<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
	Partial Class DataTableCellStyleForm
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

  'NOTA: La procedura che segue è richiesta da Progettazione Windows Form.
  'Può essere modificato in Progettazione Windows Form.  
  'Non modificarlo nell'editor del codice.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DataTableCellStyleForm))
    Me.StyleEdt = New QuabeTor.Designer.Ui.DataTableCellStyleEditor()
    Me.SuspendLayout()
    '
    'StyleEdt
    '
    Me.StyleEdt.Location = New System.Drawing.Point(12, 12)
    Me.StyleEdt.Name = "StyleEdt"
    Me.StyleEdt.Size = New System.Drawing.Size(914, 413)
    Me.StyleEdt.TabIndex = 1002
    '
    'DataTableCellStyleForm
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(939, 540)
    Me.Controls.Add(Me.StyleEdt)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Name = "DataTableCellStyleForm"
    Me.Text = "DataTableCellStyleForm"
    Me.Controls.SetChildIndex(Me.StyleEdt, 0)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents StyleEdt As QuabeTor.Designer.Ui.DataTableCellStyleEditor
End Class
End Namespace
