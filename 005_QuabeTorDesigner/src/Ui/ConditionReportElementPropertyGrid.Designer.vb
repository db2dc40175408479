Namespace Ui
Partial Class ConditionReportElementPropertyGrid
    Inherits QuabeTor.Designer.Ui.PropertyGrid

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.GeneralCtg_NameFld = New QuabeTor.Designer.Ui.TextPropertyGridEditor()
        Me.GeneralCtg_CodeFld = New QuabeTor.Designer.Ui.TextPropertyGridEditor()
        Me.GeneralCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.GeneralCtg_ConditionFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.PreparationActionsCtg_PreparationActionsEdt = New QuabeTor.Designer.Ui.PreparationActionsPropertyGridEditor()
        Me.PreparationActionsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.PreparationActionsCtg_FailOnFilterExceptionFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.SuspendLayout()
        '
        'GeneralCtg_NameFld
        '
        Me.GeneralCtg_NameFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_NameFld.Location = New System.Drawing.Point(22, 63)
        Me.GeneralCtg_NameFld.Name = "GeneralCtg_NameFld"
        Me.GeneralCtg_NameFld.Size = New System.Drawing.Size(472, 23)
        Me.GeneralCtg_NameFld.TabIndex = 1
        Me.GeneralCtg_NameFld.Tag = "1"
        Me.GeneralCtg_NameFld.Title = "[@Designer.Ui.ConditionReportElementPropertyGrid.General.Name.Title@]"
        Me.GeneralCtg_NameFld.Tooltip = "[@Designer.Ui.ConditionReportElementPropertyGrid.General.Name.Tooltip@]"
        Me.GeneralCtg_NameFld.Value = ""
        '
        'GeneralCtg_CodeFld
        '
        Me.GeneralCtg_CodeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_CodeFld.Location = New System.Drawing.Point(22, 92)
        Me.GeneralCtg_CodeFld.Name = "GeneralCtg_CodeFld"
        Me.GeneralCtg_CodeFld.Size = New System.Drawing.Size(472, 23)
        Me.GeneralCtg_CodeFld.TabIndex = 2
        Me.GeneralCtg_CodeFld.Tag = "2"
        Me.GeneralCtg_CodeFld.Title = "[@Designer.Ui.ConditionReportElementPropertyGrid.General.Code.Title@]"
        Me.GeneralCtg_CodeFld.Tooltip = "[@Designer.Ui.ConditionReportElementPropertyGrid.General.Code.Tooltip@]"
        Me.GeneralCtg_CodeFld.Value = ""
        '
        'GeneralCtg
        '
        Me.GeneralCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.GeneralCtg.Location = New System.Drawing.Point(3, 33)
        Me.GeneralCtg.Name = "GeneralCtg"
        Me.GeneralCtg.Size = New System.Drawing.Size(482, 24)
        Me.GeneralCtg.TabIndex = 0
        Me.GeneralCtg.Tag = "0"
        Me.GeneralCtg.Title = "[@Designer.Ui.ConditionReportElementPropertyGrid.General@]"
        '
        'GeneralCtg_ConditionFld
        '
        Me.GeneralCtg_ConditionFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_ConditionFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.GeneralCtg_ConditionFld.Location = New System.Drawing.Point(3, 121)
        Me.GeneralCtg_ConditionFld.Name = "GeneralCtg_ConditionFld"
        Me.GeneralCtg_ConditionFld.Size = New System.Drawing.Size(502, 24)
        Me.GeneralCtg_ConditionFld.TabIndex = 3
        Me.GeneralCtg_ConditionFld.Tag = "3"
        Me.GeneralCtg_ConditionFld.Title = "[@Designer.Ui.ConditionReportElementPropertyGrid.General.Condition.Title@]"
        Me.GeneralCtg_ConditionFld.Tooltip = "[@Designer.Ui.ConditionReportElementPropertyGrid.General.Condition.Tooltip@]"
        Me.GeneralCtg_ConditionFld.Value = Nothing
        '
        'PreparationActionsCtg_PreparationActionsEdt
        '
        Me.PreparationActionsCtg_PreparationActionsEdt.Location = New System.Drawing.Point(13, 173)
        Me.PreparationActionsCtg_PreparationActionsEdt.Name = "PreparationActionsCtg_PreparationActionsEdt"
        Me.PreparationActionsCtg_PreparationActionsEdt.Size = New System.Drawing.Size(472, 175)
        Me.PreparationActionsCtg_PreparationActionsEdt.TabIndex = 5
        Me.PreparationActionsCtg_PreparationActionsEdt.Tag = "5"
        '
        'PreparationActionsCtg
        '
        Me.PreparationActionsCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.PreparationActionsCtg.Location = New System.Drawing.Point(13, 151)
        Me.PreparationActionsCtg.Name = "PreparationActionsCtg"
        Me.PreparationActionsCtg.Size = New System.Drawing.Size(305, 25)
        Me.PreparationActionsCtg.TabIndex = 4
        Me.PreparationActionsCtg.Tag = "4"
        Me.PreparationActionsCtg.Title = "[@Designer.Ui.ConditionReportElementPropertyGrid.PreparationActions@]"
        '
        'PreparationActionsCtg_FailOnFilterExceptionFld
        '
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Location = New System.Drawing.Point(3, 354)
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Name = "PreparationActionsCtg_FailOnFilterExceptionFld"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Size = New System.Drawing.Size(502, 24)
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.TabIndex = 6
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Tag = "6"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Title = "[@Designer.Ui.ConditionReportElementPropertyGrid.PreparationActions.FailOnFilter" &
    "Exception.Title@]"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Tooltip = "[@Designer.Ui.ConditionReportElementPropertyGrid.PreparationActions.FailOnFilter" &
    "Exception.Tooltip@]"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Value = False
        '
        'ConditionReportElementPropertyGrid
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.PreparationActionsCtg_FailOnFilterExceptionFld)
        Me.Controls.Add(Me.PreparationActionsCtg_PreparationActionsEdt)
        Me.Controls.Add(Me.PreparationActionsCtg)
        Me.Controls.Add(Me.GeneralCtg_ConditionFld)
        Me.Controls.Add(Me.GeneralCtg)
        Me.Controls.Add(Me.GeneralCtg_CodeFld)
        Me.Controls.Add(Me.GeneralCtg_NameFld)
        Me.Name = "ConditionReportElementPropertyGrid"
        Me.Size = New System.Drawing.Size(500, 970)
        Me.Controls.SetChildIndex(Me.GeneralCtg_NameFld, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg_CodeFld, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg_ConditionFld, 0)
        Me.Controls.SetChildIndex(Me.PreparationActionsCtg, 0)
        Me.Controls.SetChildIndex(Me.PreparationActionsCtg_PreparationActionsEdt, 0)
        Me.Controls.SetChildIndex(Me.PreparationActionsCtg_FailOnFilterExceptionFld, 0)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GeneralCtg_NameFld As QuabeTor.Designer.Ui.TextPropertyGridEditor
    Friend WithEvents GeneralCtg_CodeFld As QuabeTor.Designer.Ui.TextPropertyGridEditor
    Friend WithEvents GeneralCtg As QuabeTor.Designer.Ui.PropertyGridCategory
    Friend WithEvents GeneralCtg_ConditionFld As QuabeTor.Designer.Ui.ExpressionPropertyGridEditor
    Friend WithEvents PreparationActionsCtg_PreparationActionsEdt As QuabeTor.Designer.Ui.PreparationActionsPropertyGridEditor
    Friend WithEvents PreparationActionsCtg As QuabeTor.Designer.Ui.PropertyGridCategory
    Friend WithEvents PreparationActionsCtg_FailOnFilterExceptionFld As QuabeTor.Designer.Ui.CheckboxPropertyGridEditor
End Class
End Namespace
