Namespace Ui
    Partial Class ValidationMessageViewer
        Inherits BaseControl

        'Control überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Me.ContentCvs = New QuabeTor.Designer.Ui.Canvas()
            Me.SuspendLayout()
            '
            'ContentCvs
            '
            Me.ContentCvs.BackColor = System.Drawing.Color.White
            Me.ContentCvs.Cursor = System.Windows.Forms.Cursors.Hand
            Me.ContentCvs.Location = New System.Drawing.Point(0, 0)
            Me.ContentCvs.Name = "ContentCvs"
            Me.ContentCvs.Size = New System.Drawing.Size(5, 5)
            Me.ContentCvs.TabIndex = 0
            '
            'ValidationMessageViewer
            '
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
            Me.AutoScroll = True
            Me.BackColor = System.Drawing.Color.White
            Me.Controls.Add(Me.ContentCvs)
            Me.Name = "ValidationMessageViewer"
            Me.Size = New System.Drawing.Size(854, 213)
            Me.ResumeLayout(False)

        End Sub

        Friend WithEvents ContentCvs As Canvas
    End Class
End Namespace
