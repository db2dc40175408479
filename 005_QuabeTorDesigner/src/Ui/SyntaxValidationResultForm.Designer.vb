Imports System.Runtime.CompilerServices
Namespace Ui
    Partial Class SyntaxValidationResultForm
        Inherits BaseForm

        'Form overrides dispose to clean up the component list.
        <DebuggerNonUserCode()> _
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing AndAlso components IsNot Nothing Then
                    components.Dispose()
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SyntaxValidationResultForm))
            Me.ErrorMessagesFld = New System.Windows.Forms.TextBox()
            Me.OkayBtn = New System.Windows.Forms.Button()
            Me.MessageLbl = New System.Windows.Forms.Label()
            Me.CodeEdt = New QuabeTor.Designer.Ui.CodeEditor()
            Me.SuspendLayout()
            '
            'ErrorMessagesFld
            '
            Me.ErrorMessagesFld.Font = New System.Drawing.Font("Consolas", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.ErrorMessagesFld.Location = New System.Drawing.Point(15, 42)
            Me.ErrorMessagesFld.Multiline = True
            Me.ErrorMessagesFld.Name = "ErrorMessagesFld"
            Me.ErrorMessagesFld.ReadOnly = True
            Me.ErrorMessagesFld.ScrollBars = System.Windows.Forms.ScrollBars.Both
            Me.ErrorMessagesFld.Size = New System.Drawing.Size(757, 113)
            Me.ErrorMessagesFld.TabIndex = 0
            '
            'OkayBtn
            '
            Me.OkayBtn.Anchor = System.Windows.Forms.AnchorStyles.None
            Me.OkayBtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
            Me.OkayBtn.Image = My.Resources.Resources.Image_Okay_016
            Me.OkayBtn.Location = New System.Drawing.Point(745, 523)
            Me.OkayBtn.Name = "OkayBtn"
            Me.OkayBtn.Size = New System.Drawing.Size(28, 26)
            Me.OkayBtn.TabIndex = 1001
            Me.OkayBtn.UseVisualStyleBackColor = True
            '
            'MessageLbl
            '
            Me.MessageLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!)
            Me.MessageLbl.Location = New System.Drawing.Point(15, 14)
            Me.MessageLbl.Name = "MessageLbl"
            Me.MessageLbl.Size = New System.Drawing.Size(757, 23)
            Me.MessageLbl.TabIndex = 1002
            Me.MessageLbl.Text = "The validation failed for the following reason(s):"
            '
            'CodeEdt
            '
            Me.CodeEdt.Location = New System.Drawing.Point(15, 161)
            Me.CodeEdt.Name = "CodeEdt"
            Me.CodeEdt.Size = New System.Drawing.Size(757, 356)
            Me.CodeEdt.TabIndex = 1003
            '
            'SyntaxValidationResultForm
            '
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
            Me.ClientSize = New System.Drawing.Size(784, 561)
            Me.Controls.Add(Me.CodeEdt)
            Me.Controls.Add(Me.MessageLbl)
            Me.Controls.Add(Me.OkayBtn)
            Me.Controls.Add(Me.ErrorMessagesFld)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
            Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "SyntaxValidationResultForm"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
            Me.Text = "SyntaxValidationResultForm"
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub

        Friend WithEvents ErrorMessagesFld As System.Windows.Forms.TextBox
        Friend WithEvents OkayBtn As Button
        Friend WithEvents MessageLbl As Label
        Friend WithEvents CodeEdt As CodeEditor
    End Class
End Namespace
