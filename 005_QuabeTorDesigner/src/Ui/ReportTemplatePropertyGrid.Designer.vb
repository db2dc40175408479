Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ReportTemplatePropertyGrid
    Inherits QuabeTor.Designer.Ui.PropertyGrid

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
        GeneralCtg_NameFld = New QuabeTor.Designer.Ui.TextPropertyGridEditor()
        GeneralCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        SuspendLayout()
        ' 
        ' GeneralCtg_NameFld
        ' 
        GeneralCtg_NameFld.BackColor = Color.FromArgb(CByte(230), CByte(230), CByte(230))
        GeneralCtg_NameFld.Location = New Point(3, 59)
        GeneralCtg_NameFld.Name = "GeneralCtg_NameFld"
        GeneralCtg_NameFld.Size = New Size(472, 23)
        GeneralCtg_NameFld.TabIndex = 5
        GeneralCtg_NameFld.Tag = "1"
        GeneralCtg_NameFld.Title = "[@Designer.Ui.ReportTemplatePropertyGrid.General.Name.Title@]"
        GeneralCtg_NameFld.Tooltip = ""
        GeneralCtg_NameFld.Value = ""
        ' 
        ' GeneralCtg
        ' 
        GeneralCtg.BackColor = Color.Gainsboro
        GeneralCtg.Location = New Point(3, 28)
        GeneralCtg.Name = "GeneralCtg"
        GeneralCtg.Size = New Size(305, 25)
        GeneralCtg.TabIndex = 4
        GeneralCtg.Tag = "0"
        GeneralCtg.Title = "[@Designer.Ui.ReportTemplatePropertyGrid.General@]"
        ' 
        ' ReportTemplatePropertyGrid
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(GeneralCtg_NameFld)
        Controls.Add(GeneralCtg)
        Name = "ReportTemplatePropertyGrid"
        Controls.SetChildIndex(GeneralCtg, 0)
        Controls.SetChildIndex(GeneralCtg_NameFld, 0)
        ResumeLayout(False)
    End Sub

    Friend WithEvents GeneralCtg_NameFld As QuabeTor.Designer.Ui.TextPropertyGridEditor
    Friend WithEvents GeneralCtg As PropertyGridCategory
End Class
End Namespace
