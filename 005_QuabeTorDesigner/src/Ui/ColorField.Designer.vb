Imports System.ComponentModel


Namespace Ui
  <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
  Partial Class ColorField
    Inherits QuabeTor.Designer.Ui.BaseControl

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
      Me.BackgroundPnl = New System.Windows.Forms.Panel()
      Me.EditLbl = New System.Windows.Forms.Label()
      Me.ColorDlg = New System.Windows.Forms.ColorDialog()
      Me.ValuePnl = New System.Windows.Forms.Panel()
      Me.BackgroundPnl.SuspendLayout()
      Me.SuspendLayout()
      '
      'BackgroundPnl
      '
      Me.BackgroundPnl.BackColor = System.Drawing.Color.White
      Me.BackgroundPnl.Controls.Add(Me.ValuePnl)
      Me.BackgroundPnl.Controls.Add(Me.EditLbl)
      Me.BackgroundPnl.Location = New System.Drawing.Point(1, 1)
      Me.BackgroundPnl.Name = "BackgroundPnl"
      Me.BackgroundPnl.Size = New System.Drawing.Size(200, 25)
      Me.BackgroundPnl.TabIndex = 1
      '
      'EditLbl
      '
      Me.EditLbl.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
      Me.EditLbl.Image = My.Resources.Resources.Image_Browse_CCC
      Me.EditLbl.Location = New System.Drawing.Point(87, 1)
      Me.EditLbl.Name = "EditLbl"
      Me.EditLbl.Size = New System.Drawing.Size(27, 23)
      Me.EditLbl.TabIndex = 3
      '
      'ColorDlg
      '
      '
      'ValuePnl
      '
      Me.ValuePnl.Location = New System.Drawing.Point(140, 1)
      Me.ValuePnl.Name = "ValuePnl"
      Me.ValuePnl.Size = New System.Drawing.Size(10, 17)
      Me.ValuePnl.TabIndex = 2
      '
      'ColorField
      '
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
      Me.BackColor = System.Drawing.Color.Gainsboro
      Me.Controls.Add(Me.BackgroundPnl)
      Me.Name = "ColorField"
      Me.Size = New System.Drawing.Size(332, 27)
      Me.BackgroundPnl.ResumeLayout(False)
      Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BackgroundPnl As System.Windows.Forms.Panel
    Friend WithEvents EditLbl As System.Windows.Forms.Label
    Friend WithEvents ColorDlg As System.Windows.Forms.ColorDialog
    Friend WithEvents ValuePnl As System.Windows.Forms.Panel
  End Class
End Namespace
