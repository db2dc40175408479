Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ActivateDatasourceBookmarkActionForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ActivateDatasourceBookmarkActionForm))
        Me.DatasourceFld = New QuabeTor.Designer.Ui.DropDownField()
        Me.DatasourceLbl = New System.Windows.Forms.Label()
        Me.BookmarkNameFld = New QuabeTor.Designer.Ui.ExpressionField()
        Me.BookmarkNameLbl = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'DatasourceFld
        '
        Me.DatasourceFld.BackColor = System.Drawing.Color.Gainsboro
        Me.DatasourceFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DatasourceFld.Location = New System.Drawing.Point(122, 21)
        Me.DatasourceFld.Name = "DatasourceFld"
        Me.DatasourceFld.Size = New System.Drawing.Size(341, 27)
        Me.DatasourceFld.TabIndex = 0
        '
        'DatasourceLbl
        '
        Me.DatasourceLbl.AutoSize = True
        Me.DatasourceLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DatasourceLbl.Location = New System.Drawing.Point(21, 26)
        Me.DatasourceLbl.Name = "DatasourceLbl"
        Me.DatasourceLbl.Size = New System.Drawing.Size(74, 17)
        Me.DatasourceLbl.TabIndex = 10007
        Me.DatasourceLbl.Text = "Datasource"
        '
        'BookmarkNameFld
        '
        Me.BookmarkNameFld.BackColor = System.Drawing.Color.Gainsboro
        Me.BookmarkNameFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.BookmarkNameFld.Location = New System.Drawing.Point(122, 54)
        Me.BookmarkNameFld.Name = "BookmarkNameFld"
        Me.BookmarkNameFld.Size = New System.Drawing.Size(341, 27)
        Me.BookmarkNameFld.TabIndex = 1
        Me.BookmarkNameFld.Value = Nothing
        '
        'BookmarkNameLbl
        '
        Me.BookmarkNameLbl.AutoSize = True
        Me.BookmarkNameLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BookmarkNameLbl.Location = New System.Drawing.Point(21, 54)
        Me.BookmarkNameLbl.Name = "BookmarkNameLbl"
        Me.BookmarkNameLbl.Size = New System.Drawing.Size(86, 17)
        Me.BookmarkNameLbl.TabIndex = 10009
        Me.BookmarkNameLbl.Text = "Bookmark Name"
        '
        'ActivateDatasourceBookmarkActionForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(965, 428)
        Me.Controls.Add(Me.BookmarkNameLbl)
        Me.Controls.Add(Me.BookmarkNameFld)
        Me.Controls.Add(Me.DatasourceLbl)
        Me.Controls.Add(Me.DatasourceFld)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ActivateDatasourceBookmarkActionForm"
        Me.Text = "ActivateDatasourceBookmarkActionForm"
        Me.Controls.SetChildIndex(Me.DatasourceFld, 0)
        Me.Controls.SetChildIndex(Me.DatasourceLbl, 0)
        Me.Controls.SetChildIndex(Me.BookmarkNameFld, 0)
        Me.Controls.SetChildIndex(Me.BookmarkNameLbl, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents DatasourceFld As DropDownField
    Friend WithEvents DatasourceLbl As Label
    Friend WithEvents BookmarkNameFld As ExpressionField
    Friend WithEvents BookmarkNameLbl As Label
End Class
End Namespace
