Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SortDatasourceObjectActionForm
    Inherits Global.QuabeTor.Designer.Ui.EntityForm

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SortDatasourceObjectActionForm))
        Me.DatasourceObjectLbl = New System.Windows.Forms.Label()
        Me.DatasourceObjectFld = New Global.QuabeTor.Designer.Ui.DatasourceObjectField()
        Me.SortSpecificationsLbl = New System.Windows.Forms.Label()
        Me.SortSpecificationsFld = New Global.QuabeTor.Designer.Ui.ExpressionField()
        Me.SuspendLayout()
        '
        'DatasourceObjectLbl
        '
        Me.DatasourceObjectLbl.AutoSize = True
        Me.DatasourceObjectLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DatasourceObjectLbl.Location = New System.Drawing.Point(21, 26)
        Me.DatasourceObjectLbl.Name = "DatasourceObjectLbl"
        Me.DatasourceObjectLbl.Size = New System.Drawing.Size(74, 17)
        Me.DatasourceObjectLbl.TabIndex = 10007
        Me.DatasourceObjectLbl.Text = "Datasource"
        '
        'DatasourceObjectFld
        '
        Me.DatasourceObjectFld.BackColor = System.Drawing.Color.Gainsboro
        Me.DatasourceObjectFld.Location = New System.Drawing.Point(150, 26)
        Me.DatasourceObjectFld.Name = "DatasourceObjectFld"
        Me.DatasourceObjectFld.Size = New System.Drawing.Size(341, 27)
        Me.DatasourceObjectFld.TabIndex = 10010
        '
        'SortSpecificationsLbl
        '
        Me.SortSpecificationsLbl.AutoSize = True
        Me.SortSpecificationsLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SortSpecificationsLbl.Location = New System.Drawing.Point(49, 74)
        Me.SortSpecificationsLbl.Name = "SortSpecificationsLbl"
        Me.SortSpecificationsLbl.Size = New System.Drawing.Size(105, 17)
        Me.SortSpecificationsLbl.TabIndex = 10012
        Me.SortSpecificationsLbl.Text = "Bookmark Name"
        '
        'SortSpecificationsFld
        '
        Me.SortSpecificationsFld.BackColor = System.Drawing.Color.Gainsboro
        Me.SortSpecificationsFld.ExpressionType = Global.QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.SortSpecificationsFld.Location = New System.Drawing.Point(150, 74)
        Me.SortSpecificationsFld.Name = "SortSpecificationsFld"
        Me.SortSpecificationsFld.Size = New System.Drawing.Size(341, 27)
        Me.SortSpecificationsFld.TabIndex = 10011
        Me.SortSpecificationsFld.Value = Nothing
        '
        'SortDatasourceObjectActionForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(965, 428)
        Me.Controls.Add(Me.SortSpecificationsLbl)
        Me.Controls.Add(Me.SortSpecificationsFld)
        Me.Controls.Add(Me.DatasourceObjectFld)
        Me.Controls.Add(Me.DatasourceObjectLbl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "SortDatasourceObjectActionForm"
        Me.Text = "InitializeDatasourceObjectActionForm"
        Me.Controls.SetChildIndex(Me.DatasourceObjectLbl, 0)
        Me.Controls.SetChildIndex(Me.DatasourceObjectFld, 0)
        Me.Controls.SetChildIndex(Me.SortSpecificationsFld, 0)
        Me.Controls.SetChildIndex(Me.SortSpecificationsLbl, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DatasourceObjectLbl As Label
    Friend WithEvents DatasourceObjectFld As DatasourceObjectField
    Friend WithEvents SortSpecificationsLbl As Label
    Friend WithEvents SortSpecificationsFld As ExpressionField
End Class
End Namespace
