Imports QuabeTor.Designer.Ui.Desktop

Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InputFieldPropertyGridEditor
    Inherits QuabeTor.Designer.Ui.PropertyGridEditor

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
        Me.FieldContainerPnl = New System.Windows.Forms.Panel
        Me.components = New System.ComponentModel.Container
        Me.TitleTtp = New QuabeTor.Designer.Ui.Desktop.FormattedToolTip
        Me.components.Add(Me.TitleTtp)
        Me.TitleCvs = New QuabeTor.Designer.Ui.Canvas
        Me.SuspendLayout()
        '
        'FieldContainerPnl
        '
        Me.FieldContainerPnl.BackColor = System.Drawing.Color.White
        Me.FieldContainerPnl.Location = New System.Drawing.Point(395, 6)
        Me.FieldContainerPnl.Name = "FieldContainerPnl"
        Me.FieldContainerPnl.Size = New System.Drawing.Size(200, 100)
        Me.FieldContainerPnl.TabIndex = 1
        '
        'TitleTtp
        '
        Me.TitleTtp.AutoPopDelay = 32767
        Me.TitleTtp.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(245, Byte), Integer))
        Me.TitleTtp.ForeColor = System.Drawing.Color.FromArgb(CType(CType(80, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.TitleTtp.InitialDelay = 1000
        Me.TitleTtp.OwnerDraw = True
        Me.TitleTtp.ReshowDelay = 100
        '
        'TitleCvs
        '
        Me.TitleCvs.BackColor = System.Drawing.SystemColors.Control
        Me.TitleCvs.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.TitleCvs.Location = New System.Drawing.Point(103, 0)
        Me.TitleCvs.Name = "TitleCvs"
        Me.TitleCvs.Size = New System.Drawing.Size(74, 21)
        Me.TitleCvs.TabIndex = 2
        Me.TitleCvs.TabStop = False
        '
        'InputFieldPropertyGridEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.Controls.Add(Me.TitleCvs)
        Me.Controls.Add(Me.FieldContainerPnl)
        Me.Name = "InputFieldPropertyGridEditor"
        Me.Size = New System.Drawing.Size(502, 24)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents FieldContainerPnl As System.Windows.Forms.Panel
    Friend WithEvents TitleTtp As QuabeTor.Designer.Ui.Desktop.FormattedToolTip
    Friend WithEvents TitleCvs As Canvas
End Class
End Namespace
