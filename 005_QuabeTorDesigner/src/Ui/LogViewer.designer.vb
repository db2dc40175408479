Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LogViewer
    Inherits QuabeTor.Designer.Ui.BaseControl

    'Das Steuerelement überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Me.CanvasCvs = New QuabeTor.Designer.Ui.GdiPlusCanvas()
        Me.SuspendLayout()
        '
        'CanvasCvs
        '
        Me.CanvasCvs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CanvasCvs.Location = New System.Drawing.Point(0, 0)
        Me.CanvasCvs.Name = "CanvasCvs"
        Me.CanvasCvs.Size = New System.Drawing.Size(817, 256)
        Me.CanvasCvs.TabIndex = 0
        '
        'LogViewer
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.CanvasCvs)
        Me.Name = "LogViewer"
        Me.Size = New System.Drawing.Size(817, 256)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CanvasCvs As GdiPlusCanvas
End Class
End Namespace
