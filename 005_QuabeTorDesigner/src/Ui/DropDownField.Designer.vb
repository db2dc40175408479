Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DropDownField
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
        Me.ValueFld = New System.Windows.Forms.ComboBox()
        Me.BackgroundPnl = New System.Windows.Forms.Panel()
        Me.BackgroundPnl.SuspendLayout()
        Me.SuspendLayout()
        '
        'ValueFld
        '
        Me.ValueFld.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.ValueFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ValueFld.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ValueFld.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ValueFld.FormattingEnabled = True
        Me.ValueFld.Location = New System.Drawing.Point(0, 0)
        Me.ValueFld.Name = "ValueFld"
        Me.ValueFld.Size = New System.Drawing.Size(197, 25)
        Me.ValueFld.TabIndex = 0
        '
        'BackgroundPnl
        '
        Me.BackgroundPnl.BackColor = System.Drawing.Color.White
        Me.BackgroundPnl.Controls.Add(Me.ValueFld)
        Me.BackgroundPnl.Location = New System.Drawing.Point(1, 1)
        Me.BackgroundPnl.Name = "BackgroundPnl"
        Me.BackgroundPnl.Size = New System.Drawing.Size(200, 25)
        Me.BackgroundPnl.TabIndex = 1
        '
        'DropDownField
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.Gainsboro
        Me.Controls.Add(Me.BackgroundPnl)
        Me.Name = "DropDownField"
        Me.Size = New System.Drawing.Size(332, 27)
        Me.BackgroundPnl.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ValueFld As System.Windows.Forms.ComboBox
    Friend WithEvents BackgroundPnl As System.Windows.Forms.Panel

End Class
End Namespace
