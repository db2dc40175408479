Namespace Ui
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Class MicrosoftWordReportVisualizationReportElementExclusionSettingsPropertyGridEditor
        Inherits StackedPropertyGridEditor

#Region "CTor - Dtor"

        <System.Diagnostics.DebuggerNonUserCode()>
        Protected Overrides Sub Dispose(disposing As Boolean)

            Try

                If disposing AndAlso (components IsNot Nothing) Then
                    components.Dispose()
                End If

            Finally

                MyBase.Dispose(disposing)

            End Try

        End Sub

#End Region

        Private components As System.ComponentModel.IContainer

#Region "Methods"

        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Me.ExclusionBehaviorFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
            Me.ReplacementTextFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
            Me.SuspendLayout()
            '
            'ExclusionBehaviorFld
            '
            Me.ExclusionBehaviorFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.ExclusionBehaviorFld.Location = New System.Drawing.Point(0, 3)
            Me.ExclusionBehaviorFld.Name = "ExclusionBehaviorFld"
            Me.ExclusionBehaviorFld.Size = New System.Drawing.Size(460, 24)
            Me.ExclusionBehaviorFld.TabIndex = 0
            Me.ExclusionBehaviorFld.Title = "[@Designer.Ui.MicrosoftWordReportVisualizationReportElementExclusionSettingsProp" &
    "ertyGridEditor.ExclusionBehavior.Title@]"
            Me.ExclusionBehaviorFld.Tooltip = "[@Designer.Ui.MicrosoftWordReportVisualizationReportElementExclusionSettingsProp" &
    "ertyGridEditor.ExclusionBehavior.Tooltip@]"
            '
            'ReplacementTextFld
            '
            Me.ReplacementTextFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.ReplacementTextFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
            Me.ReplacementTextFld.Location = New System.Drawing.Point(0, 33)
            Me.ReplacementTextFld.Name = "ReplacementTextFld"
            Me.ReplacementTextFld.Size = New System.Drawing.Size(460, 22)
            Me.ReplacementTextFld.TabIndex = 1
            Me.ReplacementTextFld.Title = "[@Designer.Ui.MicrosoftWordReportVisualizationReportElementExclusionSettingsProp" &
    "ertyGridEditor.ReplacementText.Title@]"
            Me.ReplacementTextFld.Tooltip = "[@Designer.Ui.MicrosoftWordReportVisualizationReportElementExclusionSettingsProp" &
    "ertyGridEditor.ReplacementText.Tooltip@]"
            Me.ReplacementTextFld.Value = Nothing
            '
            'MicrosoftWordReportVisualizationReportElementExclusionSettingsPropertyGridEditor
            '
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
            Me.Controls.Add(Me.ReplacementTextFld)
            Me.Controls.Add(Me.ExclusionBehaviorFld)
            Me.Name = "MicrosoftWordReportVisualizationReportElementExclusionSettingsPropertyGridEditor"
            Me.Size = New System.Drawing.Size(502, 63)
            Me.ResumeLayout(False)

        End Sub

#End Region

        Friend WithEvents ExclusionBehaviorFld As DropDownPropertyGridEditor
        Friend WithEvents ReplacementTextFld As ExpressionPropertyGridEditor

    End Class
End Namespace
