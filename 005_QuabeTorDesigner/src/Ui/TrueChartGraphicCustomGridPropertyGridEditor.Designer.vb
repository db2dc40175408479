Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TrueChartGraphicCustomGridPropertyGridEditor
    Inherits PropertyGridEditor

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(disposing As Boolean)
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
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BottomBorderPnl = New System.Windows.Forms.Panel()
        Me.LeftBorderPnl = New System.Windows.Forms.Panel()
        Me.GridCvs = New Global.QuabeTor.Designer.Ui.GdiPlusCanvas()
        Me.SuspendLayout()
        '
        'BottomBorderPnl
        '
        Me.BottomBorderPnl.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.BottomBorderPnl.Location = New System.Drawing.Point(0, 228)
        Me.BottomBorderPnl.Name = "BottomBorderPnl"
        Me.BottomBorderPnl.Size = New System.Drawing.Size(502, 10)
        Me.BottomBorderPnl.TabIndex = 1
        '
        'LeftBorderPnl
        '
        Me.LeftBorderPnl.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.LeftBorderPnl.Location = New System.Drawing.Point(38, 44)
        Me.LeftBorderPnl.Name = "LeftBorderPnl"
        Me.LeftBorderPnl.Size = New System.Drawing.Size(34, 100)
        Me.LeftBorderPnl.TabIndex = 8
        '
        'GridCvs
        '
        Me.GridCvs.BackColor = System.Drawing.Color.White
        Me.GridCvs.Location = New System.Drawing.Point(111, 24)
        Me.GridCvs.Name = "GridCvs"
        Me.GridCvs.Size = New System.Drawing.Size(150, 150)
        Me.GridCvs.TabIndex = 9
        '
        'TrueChartGraphicCustomGridPropertyGridEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.GridCvs)
        Me.Controls.Add(Me.LeftBorderPnl)
        Me.Controls.Add(Me.BottomBorderPnl)
        Me.Name = "TrueChartGraphicCustomGridPropertyGridEditor"
        Me.Size = New System.Drawing.Size(502, 241)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BottomBorderPnl As Panel
    Friend WithEvents LeftBorderPnl As Panel
    Friend WithEvents GridCvs As GdiPlusCanvas
End Class
End Namespace
