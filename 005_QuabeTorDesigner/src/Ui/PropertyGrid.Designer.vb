Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class PropertyGrid
    Inherits Global.QuabeTor.Designer.Ui.BaseControl

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <Global.System.Diagnostics.DebuggerNonUserCode()>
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
    <Global.System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.TitleLbl = New System.Windows.Forms.Label()
        Me.ContainerPnl = New System.Windows.Forms.Panel()
        Me.BufferPnl = New System.Windows.Forms.Panel()
        Me.VerticalSbr = New System.Windows.Forms.VScrollBar()
        Me.SuspendLayout()
        '
        'TitleLbl
        '
        Me.TitleLbl.BackColor = System.Drawing.Color.LightGray
        Me.TitleLbl.Font = New System.Drawing.Font("Segoe UI Semibold", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TitleLbl.Location = New System.Drawing.Point(0, 0)
        Me.TitleLbl.Name = "TitleLbl"
        Me.TitleLbl.Size = New System.Drawing.Size(500, 25)
        Me.TitleLbl.TabIndex = 0
        Me.TitleLbl.Text = "Report: Helloween!"
        Me.TitleLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ContainerPnl
        '
        Me.ContainerPnl.BackColor = System.Drawing.SystemColors.Control
        Me.ContainerPnl.Location = New System.Drawing.Point(429, 3)
        Me.ContainerPnl.Name = "ContainerPnl"
        Me.ContainerPnl.Size = New System.Drawing.Size(68, 74)
        Me.ContainerPnl.TabIndex = 1
        '
        'BufferPnl
        '
        Me.BufferPnl.BackColor = System.Drawing.SystemColors.Control
        Me.BufferPnl.Location = New System.Drawing.Point(389, 3)
        Me.BufferPnl.Name = "BufferPnl"
        Me.BufferPnl.Size = New System.Drawing.Size(34, 36)
        Me.BufferPnl.TabIndex = 3
        '
        'VerticalSbr
        '
        Me.VerticalSbr.Enabled = False
        Me.VerticalSbr.Location = New System.Drawing.Point(352, 38)
        Me.VerticalSbr.Name = "VerticalSbr"
        Me.VerticalSbr.Size = New System.Drawing.Size(10, 243)
        Me.VerticalSbr.TabIndex = 4
        '
        'PropertyGrid
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.TitleLbl)
        Me.Controls.Add(Me.BufferPnl)
        Me.Controls.Add(Me.ContainerPnl)
        Me.Controls.Add(Me.VerticalSbr)
        Me.Name = "PropertyGrid"
        Me.Size = New System.Drawing.Size(500, 513)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TitleLbl As Label
    Friend WithEvents ContainerPnl As Panel
    Friend WithEvents BufferPnl As Panel
    Friend WithEvents VerticalSbr As VScrollBar
End Class
End Namespace
