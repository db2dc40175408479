Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MsOfficeEditor
    Inherits Global.QuabeTor.Designer.Ui.BaseControl

    'Designer overrides dispose to clean up the component list.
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

    'Required by the Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Designer
    'It can be modified using the Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.UpdateTmr = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'UpdateTmr
        '
        Me.UpdateTmr.Interval = 50
        '
        'MsOfficeEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "MsOfficeEditor"
        Me.ResumeLayout(False)

    End Sub
    Protected WithEvents UpdateTmr As System.Windows.Forms.Timer
End Class
End Namespace
