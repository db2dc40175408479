Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TreeView
   Inherits BaseControl

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
#Region "Methods"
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
    Me.ContentCvs = New QuabeTor.Designer.Ui.Canvas
    Me.SuspendLayout()
    '
    'ContentCvs
    '
    Me.ContentCvs.BackColor = System.Drawing.Color.White
    Me.ContentCvs.Location = New System.Drawing.Point(0, 0)
    Me.ContentCvs.Name = "ContentCvs"
    Me.ContentCvs.Size = New System.Drawing.Size(396, 426)
    Me.ContentCvs.TabIndex = 0
    '
    'TreeView
    '
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
    Me.AutoScroll = True
    Me.Controls.Add(Me.ContentCvs)
    Me.DoubleBuffered = True
    Me.Name = "TreeView"
    Me.Size = New System.Drawing.Size(652, 503)
    Me.ResumeLayout(False)

    End Sub

#End Region

#Region "User-Interface"
    Friend WithEvents ContentCvs As Canvas

#End Region

End Class

End Namespace
