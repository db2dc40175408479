Imports System.ComponentModel

Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGeneratedAttribute()> _
Partial Class RemoveDatasourceFieldFilterActionForm
  Inherits EntityForm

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
  'It can be modified using the Component Designer.
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Dim resources As ComponentResourceManager = New ComponentResourceManager(GetType(RemoveDatasourceFieldFilterActionForm))
    DatasourceFieldFld = New DatasourceFieldField()
    DatasourceFieldLbl = New Label()
    SuspendLayout()
    ' 
    ' DatasourceFieldFld
    ' 
    DatasourceFieldFld.BackColor = Color.Gainsboro
    DatasourceFieldFld.Location = New Point(223, 27)
    DatasourceFieldFld.Name = "DatasourceFieldFld"
    DatasourceFieldFld.Size = New Size(552, 28)
    DatasourceFieldFld.TabIndex = 0
    ' 
    ' DatasourceFieldLbl
    ' 
    DatasourceFieldLbl.AutoSize = True
    DatasourceFieldLbl.Font = New System.Drawing.Font("Segoe UI", 9.75F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
    DatasourceFieldLbl.Location = New Point(23, 27)
    DatasourceFieldLbl.Name = "DatasourceFieldLbl"
    DatasourceFieldLbl.Size = New Size(74, 17)
    DatasourceFieldLbl.TabIndex = 10008
    DatasourceFieldLbl.Text = "Datasource"
    ' 
    ' RemoveDatasourceFieldFilterActionForm
    ' 
    AutoScaleMode = AutoScaleMode.None
    ClientSize = New Size(800, 450)
    Controls.Add(DatasourceFieldLbl)
    Controls.Add(DatasourceFieldFld)
    FormBorderStyle = FormBorderStyle.FixedSingle
    Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Name = "RemoveDatasourceFieldFilterActionForm"
    Text = "RemoveDatasourceFieldFilterActionForm"
    Controls.SetChildIndex(DatasourceFieldFld, 0)
    Controls.SetChildIndex(DatasourceFieldLbl, 0)
    ResumeLayout(False)
    PerformLayout()

  End Sub

  Friend WithEvents DatasourceFieldFld As DatasourceFieldField
  Friend WithEvents DatasourceFieldLbl As Label
End Class
End Namespace
