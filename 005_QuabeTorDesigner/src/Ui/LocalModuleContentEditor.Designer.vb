Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LocalModuleContentEditor
    Inherits ContentEditor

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
        Me.CodeEdt = New QuabeTor.Designer.Ui.CodeEditor()
        Me.SuspendLayout()
        '
        'CodeEdt
        '
        Me.CodeEdt.Location = New System.Drawing.Point(3, 37)
        Me.CodeEdt.Name = "CodeEdt"
        Me.CodeEdt.Size = New System.Drawing.Size(532, 284)
        Me.CodeEdt.TabIndex = 16
        '
        'LocalModuleContentEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.CodeEdt)
        Me.Name = "LocalModuleContentEditor"
        Me.Size = New System.Drawing.Size(560, 324)
        Me.Controls.SetChildIndex(Me.CodeEdt, 0)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CodeEdt As CodeEditor
End Class
End Namespace
