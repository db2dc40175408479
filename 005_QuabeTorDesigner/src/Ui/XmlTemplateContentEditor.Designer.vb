Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class XmlTemplateContentEditor
    Inherits ContentEditor

    'UserControl overrides dispose to clean up the component list.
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
        Me.XmlEdt = New QuabeTor.Designer.Ui.CodeEditor()
        Me.SuspendLayout()
        '
        'XmlEdt
        '
        Me.XmlEdt.Location = New System.Drawing.Point(87, 80)
        Me.XmlEdt.Name = "XmlEdt"
        Me.XmlEdt.Size = New System.Drawing.Size(684, 468)
        Me.XmlEdt.TabIndex = 16
        '
        'XmlTemplateContentEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.XmlEdt)
        Me.Name = "XmlTemplateContentEditor"
        Me.Size = New System.Drawing.Size(560, 324)
        Me.Controls.SetChildIndex(Me.XmlEdt, 0)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents XmlEdt As CodeEditor

End Class
End Namespace
