Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGeneratedAttribute()> _
Partial Class PropertyGridCategory
    Inherits PropertyGridComponent

    'Component overrides dispose to clean up the component list.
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

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        TitleLbl = New Label()
        SuspendLayout()
        ' 
        ' TitleLbl
        ' 
        TitleLbl.Cursor = Cursors.Hand
        TitleLbl.Dock = DockStyle.Fill
        TitleLbl.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        TitleLbl.Location = New Point(0, 0)
        TitleLbl.Name = "TitleLbl"
        TitleLbl.Padding = New Padding(5, 0, 0, 0)
        TitleLbl.Size = New Size(305, 25)
        TitleLbl.TabIndex = 0
        TitleLbl.Text = "Label1"
        TitleLbl.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' PropertyGridCategory
        ' 
        AutoScaleMode = AutoScaleMode.None
        BackColor = Color.Gainsboro
        Controls.Add(TitleLbl)
        Name = "PropertyGridCategory"
        Size = New Size(305, 25)
        ResumeLayout(False)
    End Sub

    Friend WithEvents TitleLbl As Label
End Class
End Namespace
