Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GroupActionForm
    Inherits QuabeTor.Designer.Ui.EntityForm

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GroupActionForm))
        Me.ConditionLbl = New System.Windows.Forms.Label()
        Me.ConditionFld = New QuabeTor.Designer.Ui.ExpressionField()
        Me.NameLbl = New System.Windows.Forms.Label()
        Me.NameFld = New QuabeTor.Designer.Ui.TextField()
        Me.SuspendLayout()
        '
        'ConditionLbl
        '
        Me.ConditionLbl.AutoSize = True
        Me.ConditionLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ConditionLbl.Location = New System.Drawing.Point(17, 58)
        Me.ConditionLbl.Name = "ConditionLbl"
        Me.ConditionLbl.Size = New System.Drawing.Size(105, 17)
        Me.ConditionLbl.TabIndex = 10013
        Me.ConditionLbl.Text = "Bookmark Name"
        '
        'ConditionFld
        '
        Me.ConditionFld.BackColor = System.Drawing.Color.Gainsboro
        Me.ConditionFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.ConditionFld.Location = New System.Drawing.Point(118, 58)
        Me.ConditionFld.Name = "ConditionFld"
        Me.ConditionFld.Size = New System.Drawing.Size(341, 27)
        Me.ConditionFld.TabIndex = 1
        Me.ConditionFld.Value = Nothing
        '
        'NameLbl
        '
        Me.NameLbl.AutoSize = True
        Me.NameLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NameLbl.Location = New System.Drawing.Point(17, 30)
        Me.NameLbl.Name = "NameLbl"
        Me.NameLbl.Size = New System.Drawing.Size(74, 17)
        Me.NameLbl.TabIndex = 10011
        Me.NameLbl.Text = "Datasource"
        '
        'NameFld
        '
        Me.NameFld.BackColor = System.Drawing.Color.Gainsboro
        Me.NameFld.Location = New System.Drawing.Point(118, 25)
        Me.NameFld.Name = "NameFld"
        Me.NameFld.Size = New System.Drawing.Size(341, 27)
        Me.NameFld.TabIndex = 0
        Me.NameFld.Value = ""
        '
        'GroupActionForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(523, 164)
        Me.Controls.Add(Me.NameFld)
        Me.Controls.Add(Me.ConditionLbl)
        Me.Controls.Add(Me.ConditionFld)
        Me.Controls.Add(Me.NameLbl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "GroupActionForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Groupform"
        Me.Controls.SetChildIndex(Me.NameLbl, 0)
        Me.Controls.SetChildIndex(Me.ConditionFld, 0)
        Me.Controls.SetChildIndex(Me.ConditionLbl, 0)
        Me.Controls.SetChildIndex(Me.NameFld, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ConditionLbl As Label
    Friend WithEvents ConditionFld As ExpressionField
    Friend WithEvents NameLbl As Label
    Friend WithEvents NameFld As TextField
End Class
End Namespace
