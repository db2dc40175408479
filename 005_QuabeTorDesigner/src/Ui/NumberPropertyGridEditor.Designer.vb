Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class NumberPropertyGridEditor
    Inherits QuabeTor.Designer.Ui.InputFieldPropertyGridEditor

    'Component overrides dispose to clean up the component list.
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

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        ValueFld = New TextBox()
        DecreaseLbl = New Label()
        IncreaseLbl = New Label()
        SuspendLayout()
        ' 
        ' ValueFld
        ' 
        ValueFld.BackColor = Color.White
        ValueFld.BorderStyle = BorderStyle.None
        ValueFld.Font = New Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        ValueFld.Location = New Point(0, 0)
        ValueFld.Name = "ValueFld"
        ValueFld.Size = New Size(472, 16)
        ValueFld.TabIndex = 0
        ValueFld.Tag = ""
        ValueFld.Text = "0"
        ValueFld.TextAlign = HorizontalAlignment.Center
        ' 
        ' DecreaseLbl
        ' 
        DecreaseLbl.BackColor = SystemColors.Control
        DecreaseLbl.Font = New Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        DecreaseLbl.Image = My.Resources.Resources.Image_ArrowDown_CCC
        DecreaseLbl.Location = New Point(373, 15)
        DecreaseLbl.Name = "DecreaseLbl"
        DecreaseLbl.Size = New Size(16, 10)
        DecreaseLbl.TabIndex = 9
        DecreaseLbl.TextAlign = ContentAlignment.BottomCenter
        ' 
        ' IncreaseLbl
        ' 
        IncreaseLbl.BackColor = SystemColors.Control
        IncreaseLbl.Font = New Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        IncreaseLbl.Image = My.Resources.Resources.Image_ArrowUp_CCC
        IncreaseLbl.Location = New Point(373, 6)
        IncreaseLbl.Name = "IncreaseLbl"
        IncreaseLbl.Size = New Size(16, 10)
        IncreaseLbl.TabIndex = 8
        IncreaseLbl.TextAlign = ContentAlignment.BottomCenter
        ' 
        ' NumberPropertyGridEditor
        ' 
        AutoScaleMode = AutoScaleMode.None
        Controls.Add(DecreaseLbl)
        Controls.Add(IncreaseLbl)
        Controls.Add(ValueFld)
        Name = "NumberPropertyGridEditor"
        Size = New Size(472, 23)
        Controls.SetChildIndex(ValueFld, 0)
        Controls.SetChildIndex(IncreaseLbl, 0)
        Controls.SetChildIndex(DecreaseLbl, 0)
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents ValueFld As System.Windows.Forms.TextBox
    Friend WithEvents DecreaseLbl As Label
    Friend WithEvents IncreaseLbl As Label
End Class
End Namespace
