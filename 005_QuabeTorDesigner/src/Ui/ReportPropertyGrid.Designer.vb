Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReportPropertyGrid
    Inherits PropertyGrid

    'Das Steuerelement überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Komponenten-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Komponenten-Designer erforderlich.
    'Das Bearbeiten ist mit dem Komponenten-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GeneralCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.GeneralCtg_NameFld = New QuabeTor.Designer.Ui.TextPropertyGridEditor()
        Me.GeneralCtg_DocumentTitleFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.GeneralCtg_TemplateNamesFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.GeneralCtg_ConditionFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.GeneralCtg_CultureNameFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.PreparationActionsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.PreparationActionsCtg_PreparationActionsEdt = New QuabeTor.Designer.Ui.PreparationActionsPropertyGridEditor()
        Me.ContentCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.ContentCtg_DatasourceFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.ContentCtg_ReportIdFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.PageLayoutCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.PageLayoutCtg_PageSizeFld = New QuabeTor.Designer.Ui.PageSizePropertyGridEditor()
        Me.PageLayoutCtg_PageOrientationFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.FormatCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.FormatCtg_SeparatorFld = New QuabeTor.Designer.Ui.TextPropertyGridEditor()
        Me.FormatCtg_EncodingFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.DocumentTagsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.DocumentTagsCtg_DocumentTagsEdt = New QuabeTor.Designer.Ui.ExpressionsPropertyGridEditor()
        Me.ImageSettingsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.ImageSettingsCtg_DatasourceObjectFld = New QuabeTor.Designer.Ui.DatasourceObjectPropertyGridEditor()
        Me.ImageSettingsCtg_WidthFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor()
        Me.ImageSettingsCtg_HeightFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor()
        Me.ImageSettingsCtg_ScaleFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor()
        Me.FormatCtg_EnforceRfc4180Fld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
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
        Me.GeneralCtg.Title = "[@Designer.Ui.ReportPropertyGrid.General@]"
        '
        'GeneralCtg_NameFld
        '
        Me.GeneralCtg_NameFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_NameFld.Location = New System.Drawing.Point(3, 59)
        Me.GeneralCtg_NameFld.Name = "GeneralCtg_NameFld"
        Me.GeneralCtg_NameFld.Size = New System.Drawing.Size(472, 23)
        Me.GeneralCtg_NameFld.TabIndex = 3
        Me.GeneralCtg_NameFld.Tag = "1"
        Me.GeneralCtg_NameFld.Title = "[@Designer.Ui.ReportPropertyGrid.General.Name.Title@]"
        Me.GeneralCtg_NameFld.Tooltip = "[@Designer.Ui.ReportPropertyGrid.General.Name.Tooltip@]"
        Me.GeneralCtg_NameFld.Value = ""
        '
        'GeneralCtg_DocumentTitleFld
        '
        Me.GeneralCtg_DocumentTitleFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_DocumentTitleFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.GeneralCtg_DocumentTitleFld.Location = New System.Drawing.Point(3, 88)
        Me.GeneralCtg_DocumentTitleFld.Name = "GeneralCtg_DocumentTitleFld"
        Me.GeneralCtg_DocumentTitleFld.Size = New System.Drawing.Size(502, 24)
        Me.GeneralCtg_DocumentTitleFld.TabIndex = 4
        Me.GeneralCtg_DocumentTitleFld.Tag = "2"
        Me.GeneralCtg_DocumentTitleFld.Title = "[@Designer.Ui.ReportPropertyGrid.General.DocumentTitle.Title@]"
        Me.GeneralCtg_DocumentTitleFld.Tooltip = "[@Designer.Ui.ReportPropertyGrid.General.DocumentTitle.Tooltip@]"
        Me.GeneralCtg_DocumentTitleFld.Value = Nothing
        '
        'GeneralCtg_TemplateNamesFld
        '
        Me.GeneralCtg_TemplateNamesFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_TemplateNamesFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.GeneralCtg_TemplateNamesFld.Location = New System.Drawing.Point(3, 118)
        Me.GeneralCtg_TemplateNamesFld.Name = "GeneralCtg_TemplateNamesFld"
        Me.GeneralCtg_TemplateNamesFld.Size = New System.Drawing.Size(502, 24)
        Me.GeneralCtg_TemplateNamesFld.TabIndex = 7
        Me.GeneralCtg_TemplateNamesFld.Tag = "3"
        Me.GeneralCtg_TemplateNamesFld.Title = "[@Designer.Ui.ReportPropertyGrid.General.TemplateNames.Title@]"
        Me.GeneralCtg_TemplateNamesFld.Tooltip = "[@Designer.Ui.ReportPropertyGrid.General.TemplateNames.Tooltip@]"
        Me.GeneralCtg_TemplateNamesFld.Value = Nothing
        '
        'GeneralCtg_ConditionFld
        '
        Me.GeneralCtg_ConditionFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_ConditionFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.GeneralCtg_ConditionFld.Location = New System.Drawing.Point(0, 148)
        Me.GeneralCtg_ConditionFld.Name = "GeneralCtg_ConditionFld"
        Me.GeneralCtg_ConditionFld.Size = New System.Drawing.Size(502, 24)
        Me.GeneralCtg_ConditionFld.TabIndex = 8
        Me.GeneralCtg_ConditionFld.Tag = "4"
        Me.GeneralCtg_ConditionFld.Title = "[@Designer.Ui.ReportPropertyGrid.General.Condition.Title@]"
        Me.GeneralCtg_ConditionFld.Tooltip = "[@Designer.Ui.ReportPropertyGrid.General.Condition.Tooltip@]"
        Me.GeneralCtg_ConditionFld.Value = Nothing
        '
        'GeneralCtg_CultureNameFld
        '
        Me.GeneralCtg_CultureNameFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_CultureNameFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.CultureName
        Me.GeneralCtg_CultureNameFld.Location = New System.Drawing.Point(14, 178)
        Me.GeneralCtg_CultureNameFld.Name = "GeneralCtg_CultureNameFld"
        Me.GeneralCtg_CultureNameFld.Size = New System.Drawing.Size(502, 24)
        Me.GeneralCtg_CultureNameFld.TabIndex = 9
        Me.GeneralCtg_CultureNameFld.Tag = "5"
        Me.GeneralCtg_CultureNameFld.Title = "[@Designer.Ui.ReportPropertyGrid.General.CultureName.Title@]"
        Me.GeneralCtg_CultureNameFld.Tooltip = "[@Designer.Ui.ReportPropertyGrid.General.CultureName.Tooltip@]"
        Me.GeneralCtg_CultureNameFld.Value = Nothing
        '
        'PreparationActionsCtg
        '
        Me.PreparationActionsCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.PreparationActionsCtg.Location = New System.Drawing.Point(3, 206)
        Me.PreparationActionsCtg.Name = "PreparationActionsCtg"
        Me.PreparationActionsCtg.Size = New System.Drawing.Size(305, 25)
        Me.PreparationActionsCtg.TabIndex = 10
        Me.PreparationActionsCtg.Tag = "6"
        Me.PreparationActionsCtg.Title = "[@Designer.Ui.ReportPropertyGrid.PreparationActions@]"
        '
        'PreparationActionsCtg_PreparationActionsEdt
        '
        Me.PreparationActionsCtg_PreparationActionsEdt.Location = New System.Drawing.Point(3, 228)
        Me.PreparationActionsCtg_PreparationActionsEdt.Name = "PreparationActionsCtg_PreparationActionsEdt"
        Me.PreparationActionsCtg_PreparationActionsEdt.Size = New System.Drawing.Size(472, 175)
        Me.PreparationActionsCtg_PreparationActionsEdt.TabIndex = 11
        Me.PreparationActionsCtg_PreparationActionsEdt.Tag = "7"
        '
        'ContentCtg
        '
        Me.ContentCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.ContentCtg.Location = New System.Drawing.Point(0, 635)
        Me.ContentCtg.Name = "ContentCtg"
        Me.ContentCtg.Size = New System.Drawing.Size(472, 25)
        Me.ContentCtg.TabIndex = 14
        Me.ContentCtg.Tag = "6"
        Me.ContentCtg.Title = "[@Designer.Ui.ReportPropertyGrid.Content@]"
        '
        'ContentCtg_DatasourceFld
        '
        Me.ContentCtg_DatasourceFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_DatasourceFld.Location = New System.Drawing.Point(11, 666)
        Me.ContentCtg_DatasourceFld.Name = "ContentCtg_DatasourceFld"
        Me.ContentCtg_DatasourceFld.Size = New System.Drawing.Size(460, 24)
        Me.ContentCtg_DatasourceFld.TabIndex = 15
        Me.ContentCtg_DatasourceFld.Title = "[@Designer.Ui.ReportPropertyGrid.Content.Datasource.Title@]"
        Me.ContentCtg_DatasourceFld.Tooltip = "[@Designer.Ui.ReportPropertyGrid.Content.Datasource.Tooltip@]"
        '
        'ContentCtg_ReportIdFld
        '
        Me.ContentCtg_ReportIdFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_ReportIdFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.ContentCtg_ReportIdFld.Location = New System.Drawing.Point(0, 696)
        Me.ContentCtg_ReportIdFld.Name = "ContentCtg_ReportIdFld"
        Me.ContentCtg_ReportIdFld.Size = New System.Drawing.Size(479, 24)
        Me.ContentCtg_ReportIdFld.TabIndex = 16
        Me.ContentCtg_ReportIdFld.Tag = "5"
        Me.ContentCtg_ReportIdFld.Title = "[@Designer.Ui.ReportPropertyGrid.Content.ReportId.Title@]"
        Me.ContentCtg_ReportIdFld.Tooltip = "[@Designer.Ui.ReportPropertyGrid.Content.ReportId.Tooltip@]"
        Me.ContentCtg_ReportIdFld.Value = Nothing
        '
        'PageLayoutCtg
        '
        Me.PageLayoutCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.PageLayoutCtg.Location = New System.Drawing.Point(0, 726)
        Me.PageLayoutCtg.Name = "PageLayoutCtg"
        Me.PageLayoutCtg.Size = New System.Drawing.Size(472, 25)
        Me.PageLayoutCtg.TabIndex = 17
        Me.PageLayoutCtg.Tag = "6"
        Me.PageLayoutCtg.Title = "[@Designer.Ui.ReportPropertyGrid.PageLayout@]"
        '
        'PageLayoutCtg_PageSizeFld
        '
        Me.PageLayoutCtg_PageSizeFld.Location = New System.Drawing.Point(9, 757)
        Me.PageLayoutCtg_PageSizeFld.Name = "PageLayoutCtg_PageSizeFld"
        Me.PageLayoutCtg_PageSizeFld.Size = New System.Drawing.Size(488, 179)
        Me.PageLayoutCtg_PageSizeFld.TabIndex = 18
        '
        'PageLayoutCtg_PageOrientationFld
        '
        Me.PageLayoutCtg_PageOrientationFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.PageLayoutCtg_PageOrientationFld.Location = New System.Drawing.Point(9, 933)
        Me.PageLayoutCtg_PageOrientationFld.Name = "PageLayoutCtg_PageOrientationFld"
        Me.PageLayoutCtg_PageOrientationFld.Size = New System.Drawing.Size(460, 24)
        Me.PageLayoutCtg_PageOrientationFld.TabIndex = 19
        Me.PageLayoutCtg_PageOrientationFld.Title = "[@Designer.Ui.ReportPropertyGrid.PageLayout.PageOrientation.Title@]"
        Me.PageLayoutCtg_PageOrientationFld.Tooltip = "[@Designer.Ui.ReportPropertyGrid.PageLayout.PageOrientation.Tooltip@]"
        '
        'FormatCtg
        '
        Me.FormatCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.FormatCtg.Location = New System.Drawing.Point(9, 963)
        Me.FormatCtg.Name = "FormatCtg"
        Me.FormatCtg.Size = New System.Drawing.Size(472, 25)
        Me.FormatCtg.TabIndex = 20
        Me.FormatCtg.Tag = "6"
        Me.FormatCtg.Title = "[@Designer.Ui.ReportPropertyGrid.Format@]"
        '
        'FormatCtg_SeparatorFld
        '
        Me.FormatCtg_SeparatorFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.FormatCtg_SeparatorFld.Location = New System.Drawing.Point(7, 994)
        Me.FormatCtg_SeparatorFld.Name = "FormatCtg_SeparatorFld"
        Me.FormatCtg_SeparatorFld.Size = New System.Drawing.Size(472, 23)
        Me.FormatCtg_SeparatorFld.TabIndex = 21
        Me.FormatCtg_SeparatorFld.Title = "[@Designer.Ui.ReportPropertyGrid.Format.Separator.Title@]"
        Me.FormatCtg_SeparatorFld.Tooltip = "[@Designer.Ui.ReportPropertyGrid.Format.Separator.Tooltip@]"
        Me.FormatCtg_SeparatorFld.Value = ""
        '
        'FormatCtg_EncodingFld
        '
        Me.FormatCtg_EncodingFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.FormatCtg_EncodingFld.Location = New System.Drawing.Point(11, 1023)
        Me.FormatCtg_EncodingFld.Name = "FormatCtg_EncodingFld"
        Me.FormatCtg_EncodingFld.Size = New System.Drawing.Size(483, 25)
        Me.FormatCtg_EncodingFld.TabIndex = 22
        Me.FormatCtg_EncodingFld.Title = "[@Designer.Ui.ReportPropertyGrid.Format.Encoding.Title@]"
        Me.FormatCtg_EncodingFld.Tooltip = "[@Designer.Ui.ReportPropertyGrid.Format.Encoding.Tooltip@]"
        '
        'DocumentTagsCtg
        '
        Me.DocumentTagsCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.DocumentTagsCtg.Location = New System.Drawing.Point(11, 419)
        Me.DocumentTagsCtg.Name = "DocumentTagsCtg"
        Me.DocumentTagsCtg.Size = New System.Drawing.Size(472, 25)
        Me.DocumentTagsCtg.TabIndex = 12
        Me.DocumentTagsCtg.Tag = "6"
        Me.DocumentTagsCtg.Title = "[@Designer.Ui.ReportPropertyGrid.DocumentTags@]"
        '
        'DocumentTagsCtg_DocumentTagsEdt
        '
        Me.DocumentTagsCtg_DocumentTagsEdt.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.DocumentTagsCtg_DocumentTagsEdt.Location = New System.Drawing.Point(14, 450)
        Me.DocumentTagsCtg_DocumentTagsEdt.Name = "DocumentTagsCtg_DocumentTagsEdt"
        Me.DocumentTagsCtg_DocumentTagsEdt.Size = New System.Drawing.Size(469, 179)
        Me.DocumentTagsCtg_DocumentTagsEdt.TabIndex = 13
        '
        'ImageSettingsCtg
        '
        Me.ImageSettingsCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.ImageSettingsCtg.Location = New System.Drawing.Point(11, 1110)
        Me.ImageSettingsCtg.Name = "ImageSettingsCtg"
        Me.ImageSettingsCtg.Size = New System.Drawing.Size(472, 25)
        Me.ImageSettingsCtg.TabIndex = 24
        Me.ImageSettingsCtg.Tag = "6"
        Me.ImageSettingsCtg.Title = "[@Designer.Ui.ReportPropertyGrid.ImageSettings@]"
        '
        'ImageSettingsCtg_DatasourceObjectFld
        '
        Me.ImageSettingsCtg_DatasourceObjectFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ImageSettingsCtg_DatasourceObjectFld.Location = New System.Drawing.Point(9, 1141)
        Me.ImageSettingsCtg_DatasourceObjectFld.Name = "ImageSettingsCtg_DatasourceObjectFld"
        Me.ImageSettingsCtg_DatasourceObjectFld.RequiredReportElementTypeName = "ChartReportElement"
        Me.ImageSettingsCtg_DatasourceObjectFld.Size = New System.Drawing.Size(502, 24)
        Me.ImageSettingsCtg_DatasourceObjectFld.TabIndex = 25
        Me.ImageSettingsCtg_DatasourceObjectFld.Tag = "8"
        Me.ImageSettingsCtg_DatasourceObjectFld.Title = "[@Designer.Ui.ReportPropertyGrid.ImageSettings.DatasourceObject.Title@]"
        Me.ImageSettingsCtg_DatasourceObjectFld.Tooltip = "[@Designer.Ui.ReportPropertyGrid.ImageSettings.DatasourceObject.Tooltip@]"
        Me.ImageSettingsCtg_DatasourceObjectFld.Value = Nothing
        '
        'ImageSettingsCtg_WidthFld
        '
        Me.ImageSettingsCtg_WidthFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ImageSettingsCtg_WidthFld.Location = New System.Drawing.Point(16, 1171)
        Me.ImageSettingsCtg_WidthFld.MaximumNumber = 4096
        Me.ImageSettingsCtg_WidthFld.MinimumNumber = 1
        Me.ImageSettingsCtg_WidthFld.Name = "ImageSettingsCtg_WidthFld"
        Me.ImageSettingsCtg_WidthFld.Size = New System.Drawing.Size(472, 23)
        Me.ImageSettingsCtg_WidthFld.TabIndex = 26
        Me.ImageSettingsCtg_WidthFld.Title = "[@Designer.Ui.ReportPropertyGrid.ImageSettings.Width.Title@]"
        Me.ImageSettingsCtg_WidthFld.Tooltip = "[@Designer.Ui.ReportPropertyGrid.ImageSettings.Width.Tooltip@]"
        Me.ImageSettingsCtg_WidthFld.Value = 1
        '
        'ImageSettingsCtg_HeightFld
        '
        Me.ImageSettingsCtg_HeightFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ImageSettingsCtg_HeightFld.Location = New System.Drawing.Point(16, 1200)
        Me.ImageSettingsCtg_HeightFld.MaximumNumber = 4096
        Me.ImageSettingsCtg_HeightFld.MinimumNumber = 1
        Me.ImageSettingsCtg_HeightFld.Name = "ImageSettingsCtg_HeightFld"
        Me.ImageSettingsCtg_HeightFld.Size = New System.Drawing.Size(472, 23)
        Me.ImageSettingsCtg_HeightFld.TabIndex = 27
        Me.ImageSettingsCtg_HeightFld.Title = "[@Designer.Ui.ReportPropertyGrid.ImageSettings.Height.Title@]"
        Me.ImageSettingsCtg_HeightFld.Tooltip = "[@Designer.Ui.ReportPropertyGrid.ImageSettings.Height.Tooltip@]"
        Me.ImageSettingsCtg_HeightFld.Value = 1
        '
        'ImageSettingsCtg_ScaleFld
        '
        Me.ImageSettingsCtg_ScaleFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ImageSettingsCtg_ScaleFld.Location = New System.Drawing.Point(13, 1229)
        Me.ImageSettingsCtg_ScaleFld.MaximumNumber = 150
        Me.ImageSettingsCtg_ScaleFld.MinimumNumber = 30
        Me.ImageSettingsCtg_ScaleFld.Name = "ImageSettingsCtg_ScaleFld"
        Me.ImageSettingsCtg_ScaleFld.Size = New System.Drawing.Size(472, 23)
        Me.ImageSettingsCtg_ScaleFld.TabIndex = 28
        Me.ImageSettingsCtg_ScaleFld.Title = "[@Designer.Ui.ReportPropertyGrid.ImageSettings.Scale.Title@]"
        Me.ImageSettingsCtg_ScaleFld.Tooltip = "[@Designer.Ui.ReportPropertyGrid.ImageSettings.Scale.Tooltip@]"
        Me.ImageSettingsCtg_ScaleFld.Value = 100
        '
        'FormatCtg_EnforceRfc4180Fld
        '
        Me.FormatCtg_EnforceRfc4180Fld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.FormatCtg_EnforceRfc4180Fld.Location = New System.Drawing.Point(11, 1054)
        Me.FormatCtg_EnforceRfc4180Fld.Name = "FormatCtg_EnforceRfc4180Fld"
        Me.FormatCtg_EnforceRfc4180Fld.Size = New System.Drawing.Size(502, 24)
        Me.FormatCtg_EnforceRfc4180Fld.TabIndex = 23
        Me.FormatCtg_EnforceRfc4180Fld.Title = "[@Designer.Ui.ReportPropertyGrid.Format.EnforceRfc4180.Title@]"
        Me.FormatCtg_EnforceRfc4180Fld.Tooltip = "[@Designer.Ui.ReportPropertyGrid.Format.EnforceRfc4180.Tooltip@]"
        Me.FormatCtg_EnforceRfc4180Fld.Value = False
        '
        'ReportPropertyGrid
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.FormatCtg_EnforceRfc4180Fld)
        Me.Controls.Add(Me.ImageSettingsCtg_ScaleFld)
        Me.Controls.Add(Me.ImageSettingsCtg_HeightFld)
        Me.Controls.Add(Me.ImageSettingsCtg_WidthFld)
        Me.Controls.Add(Me.ImageSettingsCtg_DatasourceObjectFld)
        Me.Controls.Add(Me.ImageSettingsCtg)
        Me.Controls.Add(Me.DocumentTagsCtg_DocumentTagsEdt)
        Me.Controls.Add(Me.DocumentTagsCtg)
        Me.Controls.Add(Me.FormatCtg_EncodingFld)
        Me.Controls.Add(Me.FormatCtg_SeparatorFld)
        Me.Controls.Add(Me.FormatCtg)
        Me.Controls.Add(Me.PageLayoutCtg_PageOrientationFld)
        Me.Controls.Add(Me.PageLayoutCtg_PageSizeFld)
        Me.Controls.Add(Me.PageLayoutCtg)
        Me.Controls.Add(Me.ContentCtg_ReportIdFld)
        Me.Controls.Add(Me.ContentCtg_DatasourceFld)
        Me.Controls.Add(Me.ContentCtg)
        Me.Controls.Add(Me.PreparationActionsCtg_PreparationActionsEdt)
        Me.Controls.Add(Me.PreparationActionsCtg)
        Me.Controls.Add(Me.GeneralCtg_CultureNameFld)
        Me.Controls.Add(Me.GeneralCtg_ConditionFld)
        Me.Controls.Add(Me.GeneralCtg_TemplateNamesFld)
        Me.Controls.Add(Me.GeneralCtg_DocumentTitleFld)
        Me.Controls.Add(Me.GeneralCtg_NameFld)
        Me.Controls.Add(Me.GeneralCtg)
        Me.Name = "ReportPropertyGrid"
        Me.Size = New System.Drawing.Size(500, 1383)
        Me.Controls.SetChildIndex(Me.GeneralCtg, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg_NameFld, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg_DocumentTitleFld, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg_TemplateNamesFld, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg_ConditionFld, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg_CultureNameFld, 0)
        Me.Controls.SetChildIndex(Me.PreparationActionsCtg, 0)
        Me.Controls.SetChildIndex(Me.PreparationActionsCtg_PreparationActionsEdt, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_DatasourceFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_ReportIdFld, 0)
        Me.Controls.SetChildIndex(Me.PageLayoutCtg, 0)
        Me.Controls.SetChildIndex(Me.PageLayoutCtg_PageSizeFld, 0)
        Me.Controls.SetChildIndex(Me.PageLayoutCtg_PageOrientationFld, 0)
        Me.Controls.SetChildIndex(Me.FormatCtg, 0)
        Me.Controls.SetChildIndex(Me.FormatCtg_SeparatorFld, 0)
        Me.Controls.SetChildIndex(Me.FormatCtg_EncodingFld, 0)
        Me.Controls.SetChildIndex(Me.DocumentTagsCtg, 0)
        Me.Controls.SetChildIndex(Me.DocumentTagsCtg_DocumentTagsEdt, 0)
        Me.Controls.SetChildIndex(Me.ImageSettingsCtg, 0)
        Me.Controls.SetChildIndex(Me.ImageSettingsCtg_DatasourceObjectFld, 0)
        Me.Controls.SetChildIndex(Me.ImageSettingsCtg_WidthFld, 0)
        Me.Controls.SetChildIndex(Me.ImageSettingsCtg_HeightFld, 0)
        Me.Controls.SetChildIndex(Me.ImageSettingsCtg_ScaleFld, 0)
        Me.Controls.SetChildIndex(Me.FormatCtg_EnforceRfc4180Fld, 0)
        Me.ResumeLayout(False)

    End Sub


    Friend WithEvents GeneralCtg As PropertyGridCategory
    Friend WithEvents GeneralCtg_NameFld As TextPropertyGridEditor
    Friend WithEvents GeneralCtg_DocumentTitleFld As ExpressionPropertyGridEditor
    Friend WithEvents GeneralCtg_TemplateNamesFld As ExpressionPropertyGridEditor
    Friend WithEvents GeneralCtg_ConditionFld As ExpressionPropertyGridEditor
    Friend WithEvents GeneralCtg_CultureNameFld As ExpressionPropertyGridEditor
    Friend WithEvents PreparationActionsCtg As PropertyGridCategory
    Friend WithEvents PreparationActionsCtg_PreparationActionsEdt As PreparationActionsPropertyGridEditor
    Friend WithEvents ContentCtg As PropertyGridCategory
    Friend WithEvents ContentCtg_DatasourceFld As DropDownPropertyGridEditor
    Friend WithEvents ContentCtg_ReportIdFld As ExpressionPropertyGridEditor
    Friend WithEvents PageLayoutCtg As PropertyGridCategory
    Friend WithEvents PageLayoutCtg_PageSizeFld As PageSizePropertyGridEditor
    Friend WithEvents PageLayoutCtg_PageOrientationFld As DropDownPropertyGridEditor
    Friend WithEvents FormatCtg As PropertyGridCategory
    Friend WithEvents FormatCtg_SeparatorFld As TextPropertyGridEditor
    Friend WithEvents FormatCtg_EncodingFld As DropDownPropertyGridEditor
    Friend WithEvents DocumentTagsCtg As PropertyGridCategory
    Friend WithEvents DocumentTagsCtg_DocumentTagsEdt As ExpressionsPropertyGridEditor
    Friend WithEvents ImageSettingsCtg As PropertyGridCategory
    Friend WithEvents ImageSettingsCtg_DatasourceObjectFld As DatasourceObjectPropertyGridEditor
    Friend WithEvents ImageSettingsCtg_WidthFld As NumberPropertyGridEditor
    Friend WithEvents ImageSettingsCtg_HeightFld As NumberPropertyGridEditor
    Friend WithEvents ImageSettingsCtg_ScaleFld As NumberPropertyGridEditor
    Friend WithEvents FormatCtg_EnforceRfc4180Fld As CheckboxPropertyGridEditor
End Class
End Namespace
