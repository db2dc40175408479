Imports QuabeTor.Designer.Runtime

Namespace Ui
Partial Class ExecuteCodeActionForm
    Inherits EntityForm

    'Форма переопределяет dispose для очистки списка компонентов.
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

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ExecuteCodeActionForm))
        CodeFld = New ExpressionField()
        CodeLbl = New Label()
        SuspendLayout()
        ' 
        ' CodeFld
        ' 
        CodeFld.BackColor = Color.Gainsboro
        CodeFld.ExpressionType = Data.ExpressionType.DefaultDynamic
        CodeFld.Location = New Point(118, 12)
        CodeFld.Name = "CodeFld"
        CodeFld.Size = New Size(341, 27)
        CodeFld.TabIndex = 1
        CodeFld.Value = Nothing
        ' 
        ' CodeLbl
        ' 
        CodeLbl.AutoSize = True
        CodeLbl.Font = New Font("Segoe UI", 9.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        CodeLbl.Location = New Point(17, 12)
        CodeLbl.Name = "CodeLbl"
        CodeLbl.Size = New Size(39, 17)
        CodeLbl.TabIndex = 10009
        CodeLbl.Text = "Code"
        ' 
        ' ExecuteCodeActionForm
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(965, 428)
        Controls.Add(CodeLbl)
        Controls.Add(CodeFld)
        FormBorderStyle = FormBorderStyle.FixedSingle
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Name = "ExecuteCodeActionForm"
        Text = "ActivateDatasourceBookmarkActionForm"
        Controls.SetChildIndex(Me.CodeFld, 0)
        Controls.SetChildIndex(Me.CodeLbl, 0)
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents CodeFld As ExpressionField
    Friend WithEvents CodeLbl As Label
End Class
End Namespace
