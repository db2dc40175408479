Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TextPropertyGridEditor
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
        TextFld = New TextBox()
        SuspendLayout()
        ' 
        ' TextFld
        ' 
        TextFld.BorderStyle = BorderStyle.None
        TextFld.Font = New Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        TextFld.Location = New Point(0, 0)
        TextFld.Name = "TextFld"
        TextFld.Size = New Size(472, 16)
        TextFld.TabIndex = 0
        ' 
        ' TextPropertyGridEditor
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.None
        Controls.Add(TextFld)
        Name = "TextPropertyGridEditor"
        Size = New Size(472, 23)
        Controls.SetChildIndex(TextFld, 0)
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents TextFld As System.Windows.Forms.TextBox
End Class
End Namespace
