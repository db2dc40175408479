Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GlobalModuleForm
    Inherits EntityForm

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GlobalModuleForm))
        Me.NameFld = New QuabeTor.Designer.Ui.TextField()
        Me.NameLbl = New System.Windows.Forms.Label()
        Me.CodeEdt = New QuabeTor.Designer.Ui.CodeEditor()
        Me.ValidateSyntaxBtn = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'NameFld
        '
        Me.NameFld.BackColor = System.Drawing.Color.Gainsboro
        Me.NameFld.Location = New System.Drawing.Point(208, 34)
        Me.NameFld.Name = "NameFld"
        Me.NameFld.Size = New System.Drawing.Size(561, 27)
        Me.NameFld.TabIndex = 0
        Me.NameFld.Value = ""
        '
        'NameLbl
        '
        Me.NameLbl.AutoSize = True
        Me.NameLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NameLbl.Location = New System.Drawing.Point(22, 44)
        Me.NameLbl.Name = "NameLbl"
        Me.NameLbl.Size = New System.Drawing.Size(74, 17)
        Me.NameLbl.TabIndex = 10008
        Me.NameLbl.Text = "Datasource"
        '
        'CodeEdt
        '
        Me.CodeEdt.Location = New System.Drawing.Point(25, 89)
        Me.CodeEdt.Name = "CodeEdt"
        Me.CodeEdt.Size = New System.Drawing.Size(684, 468)
        Me.CodeEdt.TabIndex = 1
        '
        'ValidateSyntaxBtn
        '
        Me.ValidateSyntaxBtn.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.ValidateSyntaxBtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ValidateSyntaxBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ValidateSyntax_016
        Me.ValidateSyntaxBtn.Location = New System.Drawing.Point(420, 563)
        Me.ValidateSyntaxBtn.Name = "ValidateSyntaxBtn"
        Me.ValidateSyntaxBtn.Size = New System.Drawing.Size(28, 26)
        Me.ValidateSyntaxBtn.TabIndex = 10009
        Me.ValidateSyntaxBtn.UseVisualStyleBackColor = True
        '
        'GlobalModuleForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1129, 688)
        Me.Controls.Add(Me.ValidateSyntaxBtn)
        Me.Controls.Add(Me.CodeEdt)
        Me.Controls.Add(Me.NameLbl)
        Me.Controls.Add(Me.NameFld)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "GlobalModuleForm"
        Me.Text = "GlobalModuleForm"
        Me.Controls.SetChildIndex(Me.NameFld, 0)
        Me.Controls.SetChildIndex(Me.NameLbl, 0)
        Me.Controls.SetChildIndex(Me.CodeEdt, 0)
        Me.Controls.SetChildIndex(Me.ValidateSyntaxBtn, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents NameFld As TextField
    Friend WithEvents NameLbl As Label
    Friend WithEvents CodeEdt As CodeEditor
    Friend WithEvents ValidateSyntaxBtn As Button
End Class
End Namespace
