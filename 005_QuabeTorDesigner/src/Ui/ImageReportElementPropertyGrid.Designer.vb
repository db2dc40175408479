Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ImageReportElementPropertyGrid
    Inherits QuabeTor.Designer.Ui.PropertyGrid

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
        Me.ContentCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.PreparationActionsCtg_FailOnFilterExceptionFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.PreparationActionsCtg_PreparationActionsEdt = New QuabeTor.Designer.Ui.PreparationActionsPropertyGridEditor()
        Me.PreparationActionsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.GeneralCtg_ConditionFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.GeneralCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.GeneralCtg_CodeFld = New QuabeTor.Designer.Ui.TextPropertyGridEditor()
        Me.GeneralCtg_NameFld = New QuabeTor.Designer.Ui.TextPropertyGridEditor()
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld = New QuabeTor.Designer.Ui.MicrosoftWordReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ExclusionSettingsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.ContentCtg_SourceUriFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.ContentCtg_KeepOriginalSizeFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld = New QuabeTor.Designer.Ui.MicrosoftExcelReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld = New QuabeTor.Designer.Ui.MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld = New QuabeTor.Designer.Ui.HtmlReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ContentCtg_SourceFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.ContentCtg_AwsS3RemotePathFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.ContentCtg_AwsS3BucketConnectionFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.SuspendLayout()
        '
        'ContentCtg
        '
        Me.ContentCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.ContentCtg.Location = New System.Drawing.Point(0, 389)
        Me.ContentCtg.Name = "ContentCtg"
        Me.ContentCtg.Size = New System.Drawing.Size(485, 25)
        Me.ContentCtg.TabIndex = 7
        Me.ContentCtg.Tag = "7"
        Me.ContentCtg.Title = "[@Designer.Ui.ImageReportElementPropertyGrid.Content@]"
        '
        'PreparationActionsCtg_FailOnFilterExceptionFld
        '
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Location = New System.Drawing.Point(3, 359)
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Name = "PreparationActionsCtg_FailOnFilterExceptionFld"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Size = New System.Drawing.Size(502, 24)
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.TabIndex = 6
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Tag = "6"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Title = "[@Designer.Ui.ImageReportElementPropertyGrid.PreparationActions.FailOnFilterExce" & _
    "ption.Title@]"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Tooltip = "[@Designer.Ui.ImageReportElementPropertyGrid.PreparationActions.FailOnFilterExce" & _
    "ption.Tooltip@]"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Value = False
        '
        'PreparationActionsCtg_PreparationActionsEdt
        '
        Me.PreparationActionsCtg_PreparationActionsEdt.Location = New System.Drawing.Point(13, 178)
        Me.PreparationActionsCtg_PreparationActionsEdt.Name = "PreparationActionsCtg_PreparationActionsEdt"
        Me.PreparationActionsCtg_PreparationActionsEdt.Size = New System.Drawing.Size(472, 175)
        Me.PreparationActionsCtg_PreparationActionsEdt.TabIndex = 5
        Me.PreparationActionsCtg_PreparationActionsEdt.Tag = "5"
        '
        'PreparationActionsCtg
        '
        Me.PreparationActionsCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.PreparationActionsCtg.Location = New System.Drawing.Point(13, 156)
        Me.PreparationActionsCtg.Name = "PreparationActionsCtg"
        Me.PreparationActionsCtg.Size = New System.Drawing.Size(305, 25)
        Me.PreparationActionsCtg.TabIndex = 4
        Me.PreparationActionsCtg.Tag = "4"
        Me.PreparationActionsCtg.Title = "[@Designer.Ui.ImageReportElementPropertyGrid.PreparationActions@]"
        '
        'GeneralCtg_ConditionFld
        '
        Me.GeneralCtg_ConditionFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_ConditionFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.GeneralCtg_ConditionFld.Location = New System.Drawing.Point(3, 126)
        Me.GeneralCtg_ConditionFld.Name = "GeneralCtg_ConditionFld"
        Me.GeneralCtg_ConditionFld.Size = New System.Drawing.Size(502, 24)
        Me.GeneralCtg_ConditionFld.TabIndex = 3
        Me.GeneralCtg_ConditionFld.Tag = "3"
        Me.GeneralCtg_ConditionFld.Title = "[@Designer.Ui.ImageReportElementPropertyGrid.General.Condition.Title@]"
        Me.GeneralCtg_ConditionFld.Tooltip = "[@Designer.Ui.ImageReportElementPropertyGrid.General.Condition.Tooltip@]"
        Me.GeneralCtg_ConditionFld.Value = Nothing
        '
        'GeneralCtg
        '
        Me.GeneralCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.GeneralCtg.Location = New System.Drawing.Point(3, 38)
        Me.GeneralCtg.Name = "GeneralCtg"
        Me.GeneralCtg.Size = New System.Drawing.Size(482, 24)
        Me.GeneralCtg.TabIndex = 0
        Me.GeneralCtg.Tag = "0"
        Me.GeneralCtg.Title = "[@Designer.Ui.ImageReportElementPropertyGrid.General@]"
        '
        'GeneralCtg_CodeFld
        '
        Me.GeneralCtg_CodeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_CodeFld.Location = New System.Drawing.Point(22, 97)
        Me.GeneralCtg_CodeFld.Name = "GeneralCtg_CodeFld"
        Me.GeneralCtg_CodeFld.Size = New System.Drawing.Size(472, 23)
        Me.GeneralCtg_CodeFld.TabIndex = 2
        Me.GeneralCtg_CodeFld.Tag = "2"
        Me.GeneralCtg_CodeFld.Title = "[@Designer.Ui.ImageReportElementPropertyGrid.General.Code.Title@]"
        Me.GeneralCtg_CodeFld.Tooltip = "[@Designer.Ui.ImageReportElementPropertyGrid.General.Code.Tooltip@]"
        Me.GeneralCtg_CodeFld.Value = ""
        '
        'GeneralCtg_NameFld
        '
        Me.GeneralCtg_NameFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_NameFld.Location = New System.Drawing.Point(22, 68)
        Me.GeneralCtg_NameFld.Name = "GeneralCtg_NameFld"
        Me.GeneralCtg_NameFld.Size = New System.Drawing.Size(472, 23)
        Me.GeneralCtg_NameFld.TabIndex = 1
        Me.GeneralCtg_NameFld.Tag = "1"
        Me.GeneralCtg_NameFld.Title = "[@Designer.Ui.ImageReportElementPropertyGrid.General.Name.Title@]"
        Me.GeneralCtg_NameFld.Tooltip = "[@Designer.Ui.ImageReportElementPropertyGrid.General.Name.Tooltip@]"
        Me.GeneralCtg_NameFld.Value = ""
        '
        'ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(13, 742)
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSetti" & _
    "ngsFld"
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(472, 63)
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.TabIndex = 17
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Tag = "11"
        '
        'ExclusionSettingsCtg
        '
        Me.ExclusionSettingsCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.ExclusionSettingsCtg.Location = New System.Drawing.Point(0, 711)
        Me.ExclusionSettingsCtg.Name = "ExclusionSettingsCtg"
        Me.ExclusionSettingsCtg.Size = New System.Drawing.Size(485, 25)
        Me.ExclusionSettingsCtg.TabIndex = 16
        Me.ExclusionSettingsCtg.Tag = "10"
        Me.ExclusionSettingsCtg.Title = "[@Designer.Ui.ImageReportElementPropertyGrid.ExclusionSettings@]"
        '
        'ContentCtg_SourceUriFld
        '
        Me.ContentCtg_SourceUriFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_SourceUriFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.ContentCtg_SourceUriFld.Location = New System.Drawing.Point(0, 448)
        Me.ContentCtg_SourceUriFld.Name = "ContentCtg_SourceUriFld"
        Me.ContentCtg_SourceUriFld.Size = New System.Drawing.Size(502, 24)
        Me.ContentCtg_SourceUriFld.TabIndex = 9
        Me.ContentCtg_SourceUriFld.Tag = "8"
        Me.ContentCtg_SourceUriFld.Title = "[@Designer.Ui.ImageReportElementPropertyGrid.Content.SourceUri.Title@]"
        Me.ContentCtg_SourceUriFld.Tooltip = "[@Designer.Ui.ImageReportElementPropertyGrid.Content.SourceUri.Tooltip@]"
        Me.ContentCtg_SourceUriFld.Value = Nothing
        '
        'ContentCtg_KeepOriginalSizeFld
        '
        Me.ContentCtg_KeepOriginalSizeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_KeepOriginalSizeFld.Location = New System.Drawing.Point(0, 663)
        Me.ContentCtg_KeepOriginalSizeFld.Name = "ContentCtg_KeepOriginalSizeFld"
        Me.ContentCtg_KeepOriginalSizeFld.Size = New System.Drawing.Size(502, 24)
        Me.ContentCtg_KeepOriginalSizeFld.TabIndex = 12
        Me.ContentCtg_KeepOriginalSizeFld.Tag = "9"
        Me.ContentCtg_KeepOriginalSizeFld.Title = "[@Designer.Ui.ImageReportElementPropertyGrid.Content.KeepOriginalSize.Title@]"
        Me.ContentCtg_KeepOriginalSizeFld.Tooltip = "[@Designer.Ui.ImageReportElementPropertyGrid.Content.KeepOriginalSize.Tooltip@]"
        Me.ContentCtg_KeepOriginalSizeFld.Value = False
        '
        'ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(0, 800)
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSetti" & _
    "ngsFld"
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(502, 63)
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.TabIndex = 18
        '
        'ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(0, 869)
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusio" & _
    "nSettingsFld"
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(502, 63)
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.TabIndex = 19
        '
        'ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(0, 929)
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld"
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(502, 63)
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.TabIndex = 20
        '
        'ContentCtg_SourceFld
        '
        Me.ContentCtg_SourceFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_SourceFld.Location = New System.Drawing.Point(3, 419)
        Me.ContentCtg_SourceFld.Name = "ContentCtg_SourceFld"
        Me.ContentCtg_SourceFld.Size = New System.Drawing.Size(460, 23)
        Me.ContentCtg_SourceFld.TabIndex = 8
        Me.ContentCtg_SourceFld.Title = "[@Designer.Ui.ImageReportElementPropertyGrid.Content.Source.Title@]"
        Me.ContentCtg_SourceFld.Tooltip = "[@Designer.Ui.ImageReportElementPropertyGrid.Content.Source.Tooltip@]"
        '
        'ContentCtg_AwsS3RemotePathFld
        '
        Me.ContentCtg_AwsS3RemotePathFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_AwsS3RemotePathFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.ContentCtg_AwsS3RemotePathFld.Location = New System.Drawing.Point(3, 595)
        Me.ContentCtg_AwsS3RemotePathFld.Name = "ContentCtg_AwsS3RemotePathFld"
        Me.ContentCtg_AwsS3RemotePathFld.Size = New System.Drawing.Size(502, 24)
        Me.ContentCtg_AwsS3RemotePathFld.TabIndex = 11
        Me.ContentCtg_AwsS3RemotePathFld.Tag = "8"
        Me.ContentCtg_AwsS3RemotePathFld.Title = "[@Designer.Ui.ImageReportElementPropertyGrid.Content.AwsS3RemotePath.Title@]"
        Me.ContentCtg_AwsS3RemotePathFld.Tooltip = "[@Designer.Ui.ImageReportElementPropertyGrid.Content.AwsS3RemotePath.Tooltip@]"
        Me.ContentCtg_AwsS3RemotePathFld.Value = Nothing
        '
        'ContentCtg_AwsS3BucketConnectionFld
        '
        Me.ContentCtg_AwsS3BucketConnectionFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_AwsS3BucketConnectionFld.Location = New System.Drawing.Point(22, 478)
        Me.ContentCtg_AwsS3BucketConnectionFld.Name = "ContentCtg_AwsS3BucketConnectionFld"
        Me.ContentCtg_AwsS3BucketConnectionFld.Size = New System.Drawing.Size(460, 23)
        Me.ContentCtg_AwsS3BucketConnectionFld.TabIndex = 10
        Me.ContentCtg_AwsS3BucketConnectionFld.Title = "[@Designer.Ui.ImageReportElementPropertyGrid.Content.AwsS3BucketConnection.Title@" & _
    "]"
        Me.ContentCtg_AwsS3BucketConnectionFld.Tooltip = "[@Designer.Ui.ImageReportElementPropertyGrid.Content.AwsS3BucketConnection.Toolti" & _
    "p@]"
        '
        'ImageReportElementPropertyGrid
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ContentCtg_AwsS3BucketConnectionFld)
        Me.Controls.Add(Me.ContentCtg_AwsS3RemotePathFld)
        Me.Controls.Add(Me.ContentCtg_SourceFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ContentCtg_KeepOriginalSizeFld)
        Me.Controls.Add(Me.ContentCtg_SourceUriFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg)
        Me.Controls.Add(Me.ContentCtg)
        Me.Controls.Add(Me.PreparationActionsCtg_FailOnFilterExceptionFld)
        Me.Controls.Add(Me.PreparationActionsCtg_PreparationActionsEdt)
        Me.Controls.Add(Me.PreparationActionsCtg)
        Me.Controls.Add(Me.GeneralCtg_ConditionFld)
        Me.Controls.Add(Me.GeneralCtg)
        Me.Controls.Add(Me.GeneralCtg_CodeFld)
        Me.Controls.Add(Me.GeneralCtg_NameFld)
        Me.Name = "ImageReportElementPropertyGrid"
        Me.Size = New System.Drawing.Size(500, 994)
        Me.Controls.SetChildIndex(Me.GeneralCtg_NameFld, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg_CodeFld, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg_ConditionFld, 0)
        Me.Controls.SetChildIndex(Me.PreparationActionsCtg, 0)
        Me.Controls.SetChildIndex(Me.PreparationActionsCtg_PreparationActionsEdt, 0)
        Me.Controls.SetChildIndex(Me.PreparationActionsCtg_FailOnFilterExceptionFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_SourceUriFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_KeepOriginalSizeFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_SourceFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_AwsS3RemotePathFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_AwsS3BucketConnectionFld, 0)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ContentCtg As PropertyGridCategory
    Friend WithEvents PreparationActionsCtg_FailOnFilterExceptionFld As CheckboxPropertyGridEditor
    Friend WithEvents PreparationActionsCtg_PreparationActionsEdt As PreparationActionsPropertyGridEditor
    Friend WithEvents PreparationActionsCtg As PropertyGridCategory
    Friend WithEvents GeneralCtg_ConditionFld As ExpressionPropertyGridEditor
    Friend WithEvents GeneralCtg As PropertyGridCategory
    Friend WithEvents GeneralCtg_CodeFld As TextPropertyGridEditor
    Friend WithEvents GeneralCtg_NameFld As TextPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld As MicrosoftWordReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg As PropertyGridCategory
    Friend WithEvents ContentCtg_SourceUriFld As ExpressionPropertyGridEditor
    Friend WithEvents ContentCtg_KeepOriginalSizeFld As CheckboxPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld As MicrosoftExcelReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld As MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld As HtmlReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ContentCtg_SourceFld As DropDownPropertyGridEditor
    Friend WithEvents ContentCtg_AwsS3RemotePathFld As ExpressionPropertyGridEditor
    Friend WithEvents ContentCtg_AwsS3BucketConnectionFld As DropDownPropertyGridEditor
End Class
End Namespace
