Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class List
    Inherits BaseControl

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
        ContentCvs = New Canvas()
        SuspendLayout()
        ' 
        ' ContentCvs
        ' 
        ContentCvs.BackColor = Color.White
        ContentCvs.Location = New Point(0, 0)
        ContentCvs.Name = "ContentCvs"
        ContentCvs.Size = New Size(150, 159)
        ContentCvs.TabIndex = 0
        ' 
        ' List
        ' 
        AutoScaleMode = AutoScaleMode.None
        AutoScroll = True
        BackColor = Color.White
        Controls.Add(ContentCvs)
        Name = "List"
        Size = New Size(399, 205)
        ResumeLayout(False)
    End Sub

    Friend WithEvents ContentCvs As Canvas
End Class
End Namespace
