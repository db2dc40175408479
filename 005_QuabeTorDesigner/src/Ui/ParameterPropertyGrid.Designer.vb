Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ParameterPropertyGrid
    Inherits PropertyGrid

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GeneralCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.GeneralCtg_NameFld = New QuabeTor.Designer.Ui.TextPropertyGridEditor()
        Me.DefaultValuesCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.DefaultValuesCtg_DefaultValuesEdt = New QuabeTor.Designer.Ui.ExpressionsPropertyGridEditor()
        Me.HubInputFieldCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.HubInputFieldCtg_InputFieldSpecificationFld = New QuabeTor.Designer.Ui.ParameterInputFieldSpecificationPropertyGridEditor()
        Me.SuspendLayout()
        '
        'GeneralCtg
        '
        Me.GeneralCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.GeneralCtg.Location = New System.Drawing.Point(3, 28)
        Me.GeneralCtg.Name = "GeneralCtg"
        Me.GeneralCtg.Size = New System.Drawing.Size(305, 25)
        Me.GeneralCtg.TabIndex = 2
        Me.GeneralCtg.Tag = "0"
        Me.GeneralCtg.Title = "[@Designer.Ui.ParameterPropertyGrid.General@]"
        '
        'GeneralCtg_NameFld
        '
        Me.GeneralCtg_NameFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_NameFld.Location = New System.Drawing.Point(3, 59)
        Me.GeneralCtg_NameFld.Name = "GeneralCtg_NameFld"
        Me.GeneralCtg_NameFld.Size = New System.Drawing.Size(472, 23)
        Me.GeneralCtg_NameFld.TabIndex = 3
        Me.GeneralCtg_NameFld.Tag = "1"
        Me.GeneralCtg_NameFld.Title = "[@Designer.Ui.ParameterPropertyGrid.General.Name.Title@]"
        Me.GeneralCtg_NameFld.Tooltip = "[@Designer.Ui.ParameterPropertyGrid.General.Name.Tooltip@]"
        Me.GeneralCtg_NameFld.Value = ""
        '
        'DefaultValuesCtg
        '
        Me.DefaultValuesCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.DefaultValuesCtg.Location = New System.Drawing.Point(3, 88)
        Me.DefaultValuesCtg.Name = "DefaultValuesCtg"
        Me.DefaultValuesCtg.Size = New System.Drawing.Size(305, 25)
        Me.DefaultValuesCtg.TabIndex = 4
        Me.DefaultValuesCtg.Tag = "2"
        Me.DefaultValuesCtg.Title = "[@Designer.Ui.ParameterPropertyGrid.DefaultValues@]"
        '
        'DefaultValuesCtg_DefaultValuesEdt
        '
        Me.DefaultValuesCtg_DefaultValuesEdt.ExpressionType = QuabeTor.Designer.Data.ExpressionType.ReportParameter
        Me.DefaultValuesCtg_DefaultValuesEdt.Location = New System.Drawing.Point(0, 119)
        Me.DefaultValuesCtg_DefaultValuesEdt.Name = "DefaultValuesCtg_DefaultValuesEdt"
        Me.DefaultValuesCtg_DefaultValuesEdt.Size = New System.Drawing.Size(502, 212)
        Me.DefaultValuesCtg_DefaultValuesEdt.TabIndex = 5
        Me.DefaultValuesCtg_DefaultValuesEdt.Tag = "3"
        '
        'HubInputFieldCtg
        '
        Me.HubInputFieldCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.HubInputFieldCtg.Location = New System.Drawing.Point(3, 337)
        Me.HubInputFieldCtg.Name = "HubInputFieldCtg"
        Me.HubInputFieldCtg.Size = New System.Drawing.Size(305, 25)
        Me.HubInputFieldCtg.TabIndex = 6
        Me.HubInputFieldCtg.Tag = "4"
        Me.HubInputFieldCtg.Title = "[@Designer.Ui.ParameterPropertyGrid.HubInputField@]"
        '
        'HubInputFieldCtg_InputFieldSpecificationFld
        '
        Me.HubInputFieldCtg_InputFieldSpecificationFld.Location = New System.Drawing.Point(3, 383)
        Me.HubInputFieldCtg_InputFieldSpecificationFld.Name = "HubInputFieldCtg_InputFieldSpecificationFld"
        Me.HubInputFieldCtg_InputFieldSpecificationFld.Size = New System.Drawing.Size(458, 38)
        Me.HubInputFieldCtg_InputFieldSpecificationFld.TabIndex = 7
        Me.HubInputFieldCtg_InputFieldSpecificationFld.Tag = "5"
        '
        'ParameterPropertyGrid
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.HubInputFieldCtg_InputFieldSpecificationFld)
        Me.Controls.Add(Me.HubInputFieldCtg)
        Me.Controls.Add(Me.DefaultValuesCtg_DefaultValuesEdt)
        Me.Controls.Add(Me.DefaultValuesCtg)
        Me.Controls.Add(Me.GeneralCtg_NameFld)
        Me.Controls.Add(Me.GeneralCtg)
        Me.Name = "ParameterPropertyGrid"
        Me.Controls.SetChildIndex(Me.GeneralCtg, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg_NameFld, 0)
        Me.Controls.SetChildIndex(Me.DefaultValuesCtg, 0)
        Me.Controls.SetChildIndex(Me.DefaultValuesCtg_DefaultValuesEdt, 0)
        Me.Controls.SetChildIndex(Me.HubInputFieldCtg, 0)
        Me.Controls.SetChildIndex(Me.HubInputFieldCtg_InputFieldSpecificationFld, 0)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GeneralCtg As PropertyGridCategory
    Friend WithEvents GeneralCtg_NameFld As TextPropertyGridEditor
    Friend WithEvents DefaultValuesCtg As PropertyGridCategory
    Friend WithEvents DefaultValuesCtg_DefaultValuesEdt As ExpressionsPropertyGridEditor
    Friend WithEvents HubInputFieldCtg As PropertyGridCategory
    Friend WithEvents HubInputFieldCtg_InputFieldSpecificationFld As ParameterInputFieldSpecificationPropertyGridEditor

End Class
End Namespace
