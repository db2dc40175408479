Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExpressionPropertyGridEditor
    Inherits QuabeTor.Designer.Ui.InputFieldPropertyGridEditor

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
        Me.TextFld = New System.Windows.Forms.TextBox
        Me.EditLbl = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'TextFld
        '
        Me.TextFld.BackColor = System.Drawing.Color.White
        Me.TextFld.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextFld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextFld.Location = New System.Drawing.Point(15, 4)
        Me.TextFld.Name = "TextFld"
        Me.TextFld.Size = New System.Drawing.Size(250, 16)
        Me.TextFld.TabIndex = 2
        '
        'EditLbl
        '
        Me.EditLbl.BackColor = System.Drawing.SystemColors.Control
        Me.EditLbl.Image = My.Resources.Resources.Image_Browse_CCC
        Me.EditLbl.Location = New System.Drawing.Point(337, 2)
        Me.EditLbl.Name = "EditLbl"
        Me.EditLbl.Size = New System.Drawing.Size(16, 21)
        Me.EditLbl.TabIndex = 3
        Me.EditLbl.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'ExpressionPropertyGridEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.EditLbl)
        Me.Controls.Add(Me.TextFld)
        Me.Name = "ExpressionPropertyGridEditor"
        Me.Controls.SetChildIndex(Me.TextFld, 0)
        Me.Controls.SetChildIndex(Me.EditLbl, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextFld As System.Windows.Forms.TextBox
    Friend WithEvents EditLbl As System.Windows.Forms.Label
End Class
End Namespace
