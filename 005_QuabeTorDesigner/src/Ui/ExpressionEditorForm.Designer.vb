Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ExpressionEditorForm
    Inherits BaseForm

    ''' <summary>
    ''' Required designer variable.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If (disposing AndAlso components IsNot Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ExpressionEditorForm))
        Me.OkayBtn = New System.Windows.Forms.Button()
        Me.CancelBtn = New System.Windows.Forms.Button()
        Me.InsertValueBtn = New System.Windows.Forms.Button()
        Me.InsertValueCmn = New QuabeTor.Designer.Ui.ContextMenu(Me.components)
        Me.InsertValueCmn_LocalVariableValueItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_GlobalVariableValueItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_Separator0Itm = New System.Windows.Forms.ToolStripSeparator()
        Me.InsertValueCmn_DatasourceFieldValueItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_DatasourceVariableValueItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_DatasourceObjectTitleItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_DatasourceObjectVisitorUrlItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_DatasourceEmbeddedReportIdItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_DatasourceExpressionResultItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_Separator1Itm = New System.Windows.Forms.ToolStripSeparator()
        Me.InsertValueCmn_ReportParameterItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_ExpressionParameterItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_Separator2Itm = New System.Windows.Forms.ToolStripSeparator()
        Me.InsertValueCmn_RepeatedValueItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_Separator3Itm = New System.Windows.Forms.ToolStripSeparator()
        Me.InsertValueCmn_ColorItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_HorizontalAlignmentItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_HorizontalAlignmentItm_LeftItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_HorizontalAlignmentItm_CenteredItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_HorizontalAlignmentItm_RightItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_HorizontalAlignmentItm_JustifiedItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_VerticalAlignmentItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_VerticalAlignmentItm_TopItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_VerticalAlignmentItm_MiddleItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_VerticalAlignmentItm_BottomItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_LineTypeItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_LineTypeItm_NoneItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_LineTypeItm_SingleSolidItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_LineTypeItm_SingleDashedItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_LineTypeItm_SingleDottedItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_LineTypeItm_DoubleSolidItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_DataTableCellTypeItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_DataTableCellTypeItm_DataTopHeaderItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_DataTableCellTypeItm_TotalsTopHeaderItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_DataTableCellTypeItm_SubTotalsTopHeaderItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_DataTableCellTypeItm_DataLeftHeaderItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_DataTableCellTypeItm_TotalsLeftHeaderItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_DataTableCellTypeItm_SubTotalsLeftHeaderItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_DataTableCellTypeItm_DataItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_DataTableCellTypeItm_TotalItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_DataTableCellTypeItm_SubTotalItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_DataTableCellTypeItm_FillerItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.InsertValueCmn_Separator4Itm = New System.Windows.Forms.ToolStripSeparator()
        Me.InsertValueCmn_CultureNameItm = New System.Windows.Forms.ToolStripMenuItem()
        Me.ColorDlg = New System.Windows.Forms.ColorDialog()
        Me.MainTtp = New System.Windows.Forms.ToolTip(Me.components)
        Me.EditorEdt = New QuabeTor.Designer.Ui.CodeEditor()
        Me.ValidateSyntaxBtn = New System.Windows.Forms.Button()
        Me.InsertValueCmn.SuspendLayout()
        Me.SuspendLayout()
        '
        'OkayBtn
        '
        Me.OkayBtn.Anchor = CType(0, System.Windows.Forms.AnchorStyles)
        Me.OkayBtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.OkayBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Okay_016
        Me.OkayBtn.Location = New System.Drawing.Point(683, 454)
        Me.OkayBtn.Name = "OkayBtn"
        Me.OkayBtn.Size = New System.Drawing.Size(28, 26)
        Me.OkayBtn.TabIndex = 1000
        Me.OkayBtn.UseVisualStyleBackColor = True
        '
        'CancelBtn
        '
        Me.CancelBtn.Anchor = CType(0, System.Windows.Forms.AnchorStyles)
        Me.CancelBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Cancel_016
        Me.CancelBtn.Location = New System.Drawing.Point(759, 454)
        Me.CancelBtn.Name = "CancelBtn"
        Me.CancelBtn.Size = New System.Drawing.Size(28, 26)
        Me.CancelBtn.TabIndex = 1001
        Me.CancelBtn.UseVisualStyleBackColor = True
        '
        'InsertValueBtn
        '
        Me.InsertValueBtn.Anchor = CType(0, System.Windows.Forms.AnchorStyles)
        Me.InsertValueBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_InsertText_016
        Me.InsertValueBtn.Location = New System.Drawing.Point(759, 50)
        Me.InsertValueBtn.Name = "InsertValueBtn"
        Me.InsertValueBtn.Size = New System.Drawing.Size(28, 26)
        Me.InsertValueBtn.TabIndex = 1
        Me.InsertValueBtn.UseVisualStyleBackColor = True
        '
        'InsertValueCmn
        '
        Me.InsertValueCmn.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InsertValueCmn_LocalVariableValueItm, Me.InsertValueCmn_GlobalVariableValueItm, Me.InsertValueCmn_Separator0Itm, Me.InsertValueCmn_DatasourceFieldValueItm, Me.InsertValueCmn_DatasourceVariableValueItm, Me.InsertValueCmn_DatasourceObjectTitleItm, Me.InsertValueCmn_DatasourceObjectVisitorUrlItm, Me.InsertValueCmn_DatasourceEmbeddedReportIdItm, Me.InsertValueCmn_DatasourceExpressionResultItm, Me.InsertValueCmn_Separator1Itm, Me.InsertValueCmn_ReportParameterItm, Me.InsertValueCmn_ExpressionParameterItm, Me.InsertValueCmn_Separator2Itm, Me.InsertValueCmn_RepeatedValueItm, Me.InsertValueCmn_Separator3Itm, Me.InsertValueCmn_ColorItm, Me.InsertValueCmn_HorizontalAlignmentItm, Me.InsertValueCmn_VerticalAlignmentItm, Me.InsertValueCmn_LineTypeItm, Me.InsertValueCmn_DataTableCellTypeItm, Me.InsertValueCmn_Separator4Itm, Me.InsertValueCmn_CultureNameItm})
        Me.InsertValueCmn.Name = "InsertValueCmn"
        Me.InsertValueCmn.Size = New System.Drawing.Size(253, 408)
        '
        'InsertValueCmn_LocalVariableValueItm
        '
        Me.InsertValueCmn_LocalVariableValueItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Variable_016
        Me.InsertValueCmn_LocalVariableValueItm.Name = "InsertValueCmn_LocalVariableValueItm"
        Me.InsertValueCmn_LocalVariableValueItm.Size = New System.Drawing.Size(252, 22)
        Me.InsertValueCmn_LocalVariableValueItm.Text = "Local Variable Value..."
        '
        'InsertValueCmn_GlobalVariableValueItm
        '
        Me.InsertValueCmn_GlobalVariableValueItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Variable_016
        Me.InsertValueCmn_GlobalVariableValueItm.Name = "InsertValueCmn_GlobalVariableValueItm"
        Me.InsertValueCmn_GlobalVariableValueItm.Size = New System.Drawing.Size(252, 22)
        Me.InsertValueCmn_GlobalVariableValueItm.Text = "Global Variable Value..."
        '
        'InsertValueCmn_Separator0Itm
        '
        Me.InsertValueCmn_Separator0Itm.Name = "InsertValueCmn_Separator0Itm"
        Me.InsertValueCmn_Separator0Itm.Size = New System.Drawing.Size(249, 6)
        '
        'InsertValueCmn_DatasourceFieldValueItm
        '
        Me.InsertValueCmn_DatasourceFieldValueItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_DatasourceField_016
        Me.InsertValueCmn_DatasourceFieldValueItm.Name = "InsertValueCmn_DatasourceFieldValueItm"
        Me.InsertValueCmn_DatasourceFieldValueItm.Size = New System.Drawing.Size(252, 22)
        Me.InsertValueCmn_DatasourceFieldValueItm.Text = "Datasource Field Value..."
        '
        'InsertValueCmn_DatasourceVariableValueItm
        '
        Me.InsertValueCmn_DatasourceVariableValueItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Variable_016
        Me.InsertValueCmn_DatasourceVariableValueItm.Name = "InsertValueCmn_DatasourceVariableValueItm"
        Me.InsertValueCmn_DatasourceVariableValueItm.Size = New System.Drawing.Size(252, 22)
        Me.InsertValueCmn_DatasourceVariableValueItm.Text = "Datasource Variable Value..."
        '
        'InsertValueCmn_DatasourceObjectTitleItm
        '
        Me.InsertValueCmn_DatasourceObjectTitleItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_DatasourceElement_016
        Me.InsertValueCmn_DatasourceObjectTitleItm.Name = "InsertValueCmn_DatasourceObjectTitleItm"
        Me.InsertValueCmn_DatasourceObjectTitleItm.Size = New System.Drawing.Size(252, 22)
        Me.InsertValueCmn_DatasourceObjectTitleItm.Text = "Datasource Object Title#"
        '
        'InsertValueCmn_DatasourceObjectVisitorUrlItm
        '
        Me.InsertValueCmn_DatasourceObjectVisitorUrlItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_DatasourceElement_016
        Me.InsertValueCmn_DatasourceObjectVisitorUrlItm.Name = "InsertValueCmn_DatasourceObjectVisitorUrlItm"
        Me.InsertValueCmn_DatasourceObjectVisitorUrlItm.Size = New System.Drawing.Size(252, 22)
        Me.InsertValueCmn_DatasourceObjectVisitorUrlItm.Text = "Datasource Object Visitor URL"
        '
        'InsertValueCmn_DatasourceEmbeddedReportIdItm
        '
        Me.InsertValueCmn_DatasourceEmbeddedReportIdItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_DatasourceElement_016
        Me.InsertValueCmn_DatasourceEmbeddedReportIdItm.Name = "InsertValueCmn_DatasourceEmbeddedReportIdItm"
        Me.InsertValueCmn_DatasourceEmbeddedReportIdItm.Size = New System.Drawing.Size(252, 22)
        Me.InsertValueCmn_DatasourceEmbeddedReportIdItm.Text = "Datasource Embedded Report ID#"
        '
        'InsertValueCmn_DatasourceExpressionResultItm
        '
        Me.InsertValueCmn_DatasourceExpressionResultItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Expression_016
        Me.InsertValueCmn_DatasourceExpressionResultItm.Name = "InsertValueCmn_DatasourceExpressionResultItm"
        Me.InsertValueCmn_DatasourceExpressionResultItm.Size = New System.Drawing.Size(252, 22)
        Me.InsertValueCmn_DatasourceExpressionResultItm.Text = "Datasource Expression"
        '
        'InsertValueCmn_Separator1Itm
        '
        Me.InsertValueCmn_Separator1Itm.Name = "InsertValueCmn_Separator1Itm"
        Me.InsertValueCmn_Separator1Itm.Size = New System.Drawing.Size(249, 6)
        '
        'InsertValueCmn_ReportParameterItm
        '
        Me.InsertValueCmn_ReportParameterItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Parameter_016
        Me.InsertValueCmn_ReportParameterItm.Name = "InsertValueCmn_ReportParameterItm"
        Me.InsertValueCmn_ReportParameterItm.Size = New System.Drawing.Size(252, 22)
        Me.InsertValueCmn_ReportParameterItm.Text = "Report Parameter"
        '
        'InsertValueCmn_ExpressionParameterItm
        '
        Me.InsertValueCmn_ExpressionParameterItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Parameter_016
        Me.InsertValueCmn_ExpressionParameterItm.Name = "InsertValueCmn_ExpressionParameterItm"
        Me.InsertValueCmn_ExpressionParameterItm.Size = New System.Drawing.Size(252, 22)
        Me.InsertValueCmn_ExpressionParameterItm.Text = "Expression Parameter"
        '
        'InsertValueCmn_Separator2Itm
        '
        Me.InsertValueCmn_Separator2Itm.Name = "InsertValueCmn_Separator2Itm"
        Me.InsertValueCmn_Separator2Itm.Size = New System.Drawing.Size(249, 6)
        '
        'InsertValueCmn_RepeatedValueItm
        '
        Me.InsertValueCmn_RepeatedValueItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ReportElement_Repeater_016
        Me.InsertValueCmn_RepeatedValueItm.Name = "InsertValueCmn_RepeatedValueItm"
        Me.InsertValueCmn_RepeatedValueItm.Size = New System.Drawing.Size(252, 22)
        Me.InsertValueCmn_RepeatedValueItm.Text = "Repeated Value"
        '
        'InsertValueCmn_Separator3Itm
        '
        Me.InsertValueCmn_Separator3Itm.Name = "InsertValueCmn_Separator3Itm"
        Me.InsertValueCmn_Separator3Itm.Size = New System.Drawing.Size(249, 6)
        '
        'InsertValueCmn_ColorItm
        '
        Me.InsertValueCmn_ColorItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Color_016
        Me.InsertValueCmn_ColorItm.Name = "InsertValueCmn_ColorItm"
        Me.InsertValueCmn_ColorItm.Size = New System.Drawing.Size(252, 22)
        Me.InsertValueCmn_ColorItm.Text = "Color..."
        '
        'InsertValueCmn_HorizontalAlignmentItm
        '
        Me.InsertValueCmn_HorizontalAlignmentItm.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InsertValueCmn_HorizontalAlignmentItm_LeftItm, Me.InsertValueCmn_HorizontalAlignmentItm_CenteredItm, Me.InsertValueCmn_HorizontalAlignmentItm_RightItm, Me.InsertValueCmn_HorizontalAlignmentItm_JustifiedItm})
        Me.InsertValueCmn_HorizontalAlignmentItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_HorizontalContentAlignment_016
        Me.InsertValueCmn_HorizontalAlignmentItm.Name = "InsertValueCmn_HorizontalAlignmentItm"
        Me.InsertValueCmn_HorizontalAlignmentItm.Size = New System.Drawing.Size(252, 22)
        Me.InsertValueCmn_HorizontalAlignmentItm.Text = "Horizontal Alignment"
        '
        'InsertValueCmn_HorizontalAlignmentItm_LeftItm
        '
        Me.InsertValueCmn_HorizontalAlignmentItm_LeftItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_HorizontalContentAlignment_Left_016
        Me.InsertValueCmn_HorizontalAlignmentItm_LeftItm.Name = "InsertValueCmn_HorizontalAlignmentItm_LeftItm"
        Me.InsertValueCmn_HorizontalAlignmentItm_LeftItm.Size = New System.Drawing.Size(122, 22)
        Me.InsertValueCmn_HorizontalAlignmentItm_LeftItm.Text = "Left"
        '
        'InsertValueCmn_HorizontalAlignmentItm_CenteredItm
        '
        Me.InsertValueCmn_HorizontalAlignmentItm_CenteredItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_HorizontalContentAlignment_Centered_016
        Me.InsertValueCmn_HorizontalAlignmentItm_CenteredItm.Name = "InsertValueCmn_HorizontalAlignmentItm_CenteredItm"
        Me.InsertValueCmn_HorizontalAlignmentItm_CenteredItm.Size = New System.Drawing.Size(122, 22)
        Me.InsertValueCmn_HorizontalAlignmentItm_CenteredItm.Text = "Centered"
        '
        'InsertValueCmn_HorizontalAlignmentItm_RightItm
        '
        Me.InsertValueCmn_HorizontalAlignmentItm_RightItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_HorizontalContentAlignment_Right_016
        Me.InsertValueCmn_HorizontalAlignmentItm_RightItm.Name = "InsertValueCmn_HorizontalAlignmentItm_RightItm"
        Me.InsertValueCmn_HorizontalAlignmentItm_RightItm.Size = New System.Drawing.Size(122, 22)
        Me.InsertValueCmn_HorizontalAlignmentItm_RightItm.Text = "Right"
        '
        'InsertValueCmn_HorizontalAlignmentItm_JustifiedItm
        '
        Me.InsertValueCmn_HorizontalAlignmentItm_JustifiedItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_HorizontalContentAlignment_Justified_016
        Me.InsertValueCmn_HorizontalAlignmentItm_JustifiedItm.Name = "InsertValueCmn_HorizontalAlignmentItm_JustifiedItm"
        Me.InsertValueCmn_HorizontalAlignmentItm_JustifiedItm.Size = New System.Drawing.Size(122, 22)
        Me.InsertValueCmn_HorizontalAlignmentItm_JustifiedItm.Text = "Justified"
        '
        'InsertValueCmn_VerticalAlignmentItm
        '
        Me.InsertValueCmn_VerticalAlignmentItm.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InsertValueCmn_VerticalAlignmentItm_TopItm, Me.InsertValueCmn_VerticalAlignmentItm_MiddleItm, Me.InsertValueCmn_VerticalAlignmentItm_BottomItm})
        Me.InsertValueCmn_VerticalAlignmentItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_VerticalContentAlignment_016
        Me.InsertValueCmn_VerticalAlignmentItm.Name = "InsertValueCmn_VerticalAlignmentItm"
        Me.InsertValueCmn_VerticalAlignmentItm.Size = New System.Drawing.Size(252, 22)
        Me.InsertValueCmn_VerticalAlignmentItm.Text = "Vertical Alignment"
        '
        'InsertValueCmn_VerticalAlignmentItm_TopItm
        '
        Me.InsertValueCmn_VerticalAlignmentItm_TopItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_VerticalContentAlignment_Top_016
        Me.InsertValueCmn_VerticalAlignmentItm_TopItm.Name = "InsertValueCmn_VerticalAlignmentItm_TopItm"
        Me.InsertValueCmn_VerticalAlignmentItm_TopItm.Size = New System.Drawing.Size(114, 22)
        Me.InsertValueCmn_VerticalAlignmentItm_TopItm.Text = "Top"
        '
        'InsertValueCmn_VerticalAlignmentItm_MiddleItm
        '
        Me.InsertValueCmn_VerticalAlignmentItm_MiddleItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_VerticalContentAlignment_Middle_016
        Me.InsertValueCmn_VerticalAlignmentItm_MiddleItm.Name = "InsertValueCmn_VerticalAlignmentItm_MiddleItm"
        Me.InsertValueCmn_VerticalAlignmentItm_MiddleItm.Size = New System.Drawing.Size(114, 22)
        Me.InsertValueCmn_VerticalAlignmentItm_MiddleItm.Text = "Middle"
        '
        'InsertValueCmn_VerticalAlignmentItm_BottomItm
        '
        Me.InsertValueCmn_VerticalAlignmentItm_BottomItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_VerticalContentAlignment_Bottom_016
        Me.InsertValueCmn_VerticalAlignmentItm_BottomItm.Name = "InsertValueCmn_VerticalAlignmentItm_BottomItm"
        Me.InsertValueCmn_VerticalAlignmentItm_BottomItm.Size = New System.Drawing.Size(114, 22)
        Me.InsertValueCmn_VerticalAlignmentItm_BottomItm.Text = "Bottom"
        '
        'InsertValueCmn_LineTypeItm
        '
        Me.InsertValueCmn_LineTypeItm.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InsertValueCmn_LineTypeItm_NoneItm, Me.InsertValueCmn_LineTypeItm_SingleSolidItm, Me.InsertValueCmn_LineTypeItm_SingleDashedItm, Me.InsertValueCmn_LineTypeItm_SingleDottedItm, Me.InsertValueCmn_LineTypeItm_DoubleSolidItm})
        Me.InsertValueCmn_LineTypeItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_LineType_016
        Me.InsertValueCmn_LineTypeItm.Name = "InsertValueCmn_LineTypeItm"
        Me.InsertValueCmn_LineTypeItm.Size = New System.Drawing.Size(252, 22)
        Me.InsertValueCmn_LineTypeItm.Text = "Line Type"
        '
        'InsertValueCmn_LineTypeItm_NoneItm
        '
        Me.InsertValueCmn_LineTypeItm_NoneItm.Name = "InsertValueCmn_LineTypeItm_NoneItm"
        Me.InsertValueCmn_LineTypeItm_NoneItm.Size = New System.Drawing.Size(141, 22)
        Me.InsertValueCmn_LineTypeItm_NoneItm.Text = "None"
        '
        'InsertValueCmn_LineTypeItm_SingleSolidItm
        '
        Me.InsertValueCmn_LineTypeItm_SingleSolidItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_LineType_SingleSolid_016
        Me.InsertValueCmn_LineTypeItm_SingleSolidItm.Name = "InsertValueCmn_LineTypeItm_SingleSolidItm"
        Me.InsertValueCmn_LineTypeItm_SingleSolidItm.Size = New System.Drawing.Size(141, 22)
        Me.InsertValueCmn_LineTypeItm_SingleSolidItm.Text = "Solid"
        '
        'InsertValueCmn_LineTypeItm_SingleDashedItm
        '
        Me.InsertValueCmn_LineTypeItm_SingleDashedItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_LineType_SingleDashed_016
        Me.InsertValueCmn_LineTypeItm_SingleDashedItm.Name = "InsertValueCmn_LineTypeItm_SingleDashedItm"
        Me.InsertValueCmn_LineTypeItm_SingleDashedItm.Size = New System.Drawing.Size(141, 22)
        Me.InsertValueCmn_LineTypeItm_SingleDashedItm.Text = "Dashed"
        '
        'InsertValueCmn_LineTypeItm_SingleDottedItm
        '
        Me.InsertValueCmn_LineTypeItm_SingleDottedItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_LineType_SingleDotted_016
        Me.InsertValueCmn_LineTypeItm_SingleDottedItm.Name = "InsertValueCmn_LineTypeItm_SingleDottedItm"
        Me.InsertValueCmn_LineTypeItm_SingleDottedItm.Size = New System.Drawing.Size(141, 22)
        Me.InsertValueCmn_LineTypeItm_SingleDottedItm.Text = "Dotted"
        '
        'InsertValueCmn_LineTypeItm_DoubleSolidItm
        '
        Me.InsertValueCmn_LineTypeItm_DoubleSolidItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_LineType_DoubleSolid_016
        Me.InsertValueCmn_LineTypeItm_DoubleSolidItm.Name = "InsertValueCmn_LineTypeItm_DoubleSolidItm"
        Me.InsertValueCmn_LineTypeItm_DoubleSolidItm.Size = New System.Drawing.Size(141, 22)
        Me.InsertValueCmn_LineTypeItm_DoubleSolidItm.Text = "Double Solid"
        '
        'InsertValueCmn_DataTableCellTypeItm
        '
        Me.InsertValueCmn_DataTableCellTypeItm.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InsertValueCmn_DataTableCellTypeItm_DataTopHeaderItm, Me.InsertValueCmn_DataTableCellTypeItm_TotalsTopHeaderItm, Me.InsertValueCmn_DataTableCellTypeItm_SubTotalsTopHeaderItm, Me.InsertValueCmn_DataTableCellTypeItm_DataLeftHeaderItm, Me.InsertValueCmn_DataTableCellTypeItm_TotalsLeftHeaderItm, Me.InsertValueCmn_DataTableCellTypeItm_SubTotalsLeftHeaderItm, Me.InsertValueCmn_DataTableCellTypeItm_DataItm, Me.InsertValueCmn_DataTableCellTypeItm_TotalItm, Me.InsertValueCmn_DataTableCellTypeItm_SubTotalItm, Me.InsertValueCmn_DataTableCellTypeItm_FillerItm})
        Me.InsertValueCmn_DataTableCellTypeItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_TableCell_016
        Me.InsertValueCmn_DataTableCellTypeItm.Name = "InsertValueCmn_DataTableCellTypeItm"
        Me.InsertValueCmn_DataTableCellTypeItm.Size = New System.Drawing.Size(252, 22)
        Me.InsertValueCmn_DataTableCellTypeItm.Text = "Table Cell Type"
        '
        'InsertValueCmn_DataTableCellTypeItm_DataTopHeaderItm
        '
        Me.InsertValueCmn_DataTableCellTypeItm_DataTopHeaderItm.Name = "InsertValueCmn_DataTableCellTypeItm_DataTopHeaderItm"
        Me.InsertValueCmn_DataTableCellTypeItm_DataTopHeaderItm.Size = New System.Drawing.Size(191, 22)
        Me.InsertValueCmn_DataTableCellTypeItm_DataTopHeaderItm.Text = "Data Top Header"
        '
        'InsertValueCmn_DataTableCellTypeItm_TotalsTopHeaderItm
        '
        Me.InsertValueCmn_DataTableCellTypeItm_TotalsTopHeaderItm.Name = "InsertValueCmn_DataTableCellTypeItm_TotalsTopHeaderItm"
        Me.InsertValueCmn_DataTableCellTypeItm_TotalsTopHeaderItm.Size = New System.Drawing.Size(191, 22)
        Me.InsertValueCmn_DataTableCellTypeItm_TotalsTopHeaderItm.Text = "Totals Top Header"
        '
        'InsertValueCmn_DataTableCellTypeItm_SubTotalsTopHeaderItm
        '
        Me.InsertValueCmn_DataTableCellTypeItm_SubTotalsTopHeaderItm.Name = "InsertValueCmn_DataTableCellTypeItm_SubTotalsTopHeaderItm"
        Me.InsertValueCmn_DataTableCellTypeItm_SubTotalsTopHeaderItm.Size = New System.Drawing.Size(191, 22)
        Me.InsertValueCmn_DataTableCellTypeItm_SubTotalsTopHeaderItm.Text = "Sub Totals Top Header"
        '
        'InsertValueCmn_DataTableCellTypeItm_DataLeftHeaderItm
        '
        Me.InsertValueCmn_DataTableCellTypeItm_DataLeftHeaderItm.Name = "InsertValueCmn_DataTableCellTypeItm_DataLeftHeaderItm"
        Me.InsertValueCmn_DataTableCellTypeItm_DataLeftHeaderItm.Size = New System.Drawing.Size(191, 22)
        Me.InsertValueCmn_DataTableCellTypeItm_DataLeftHeaderItm.Text = "Data Left Header"
        '
        'InsertValueCmn_DataTableCellTypeItm_TotalsLeftHeaderItm
        '
        Me.InsertValueCmn_DataTableCellTypeItm_TotalsLeftHeaderItm.Name = "InsertValueCmn_DataTableCellTypeItm_TotalsLeftHeaderItm"
        Me.InsertValueCmn_DataTableCellTypeItm_TotalsLeftHeaderItm.Size = New System.Drawing.Size(191, 22)
        Me.InsertValueCmn_DataTableCellTypeItm_TotalsLeftHeaderItm.Text = "Totals Left Header"
        '
        'InsertValueCmn_DataTableCellTypeItm_SubTotalsLeftHeaderItm
        '
        Me.InsertValueCmn_DataTableCellTypeItm_SubTotalsLeftHeaderItm.Name = "InsertValueCmn_DataTableCellTypeItm_SubTotalsLeftHeaderItm"
        Me.InsertValueCmn_DataTableCellTypeItm_SubTotalsLeftHeaderItm.Size = New System.Drawing.Size(191, 22)
        Me.InsertValueCmn_DataTableCellTypeItm_SubTotalsLeftHeaderItm.Text = "Sub Totals Left Header"
        '
        'InsertValueCmn_DataTableCellTypeItm_DataItm
        '
        Me.InsertValueCmn_DataTableCellTypeItm_DataItm.Name = "InsertValueCmn_DataTableCellTypeItm_DataItm"
        Me.InsertValueCmn_DataTableCellTypeItm_DataItm.Size = New System.Drawing.Size(191, 22)
        Me.InsertValueCmn_DataTableCellTypeItm_DataItm.Text = "Data"
        '
        'InsertValueCmn_DataTableCellTypeItm_TotalItm
        '
        Me.InsertValueCmn_DataTableCellTypeItm_TotalItm.Name = "InsertValueCmn_DataTableCellTypeItm_TotalItm"
        Me.InsertValueCmn_DataTableCellTypeItm_TotalItm.Size = New System.Drawing.Size(191, 22)
        Me.InsertValueCmn_DataTableCellTypeItm_TotalItm.Text = "Total"
        '
        'InsertValueCmn_DataTableCellTypeItm_SubTotalItm
        '
        Me.InsertValueCmn_DataTableCellTypeItm_SubTotalItm.Name = "InsertValueCmn_DataTableCellTypeItm_SubTotalItm"
        Me.InsertValueCmn_DataTableCellTypeItm_SubTotalItm.Size = New System.Drawing.Size(191, 22)
        Me.InsertValueCmn_DataTableCellTypeItm_SubTotalItm.Text = "Sub Total"
        '
        'InsertValueCmn_DataTableCellTypeItm_FillerItm
        '
        Me.InsertValueCmn_DataTableCellTypeItm_FillerItm.Name = "InsertValueCmn_DataTableCellTypeItm_FillerItm"
        Me.InsertValueCmn_DataTableCellTypeItm_FillerItm.Size = New System.Drawing.Size(191, 22)
        Me.InsertValueCmn_DataTableCellTypeItm_FillerItm.Text = "Filler"
        '
        'InsertValueCmn_Separator4Itm
        '
        Me.InsertValueCmn_Separator4Itm.Name = "InsertValueCmn_Separator4Itm"
        Me.InsertValueCmn_Separator4Itm.Size = New System.Drawing.Size(249, 6)
        '
        'InsertValueCmn_CultureNameItm
        '
        Me.InsertValueCmn_CultureNameItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Culture_016
        Me.InsertValueCmn_CultureNameItm.Name = "InsertValueCmn_CultureNameItm"
        Me.InsertValueCmn_CultureNameItm.Size = New System.Drawing.Size(252, 22)
        Me.InsertValueCmn_CultureNameItm.Text = "Culture Name..."
        '
        'EditorEdt
        '
        Me.EditorEdt.Location = New System.Drawing.Point(10, 10)
        Me.EditorEdt.Name = "EditorEdt"
        Me.EditorEdt.Size = New System.Drawing.Size(750, 400)
        Me.EditorEdt.TabIndex = 0
        '
        'ValidateSyntaxBtn
        '
        Me.ValidateSyntaxBtn.Anchor = CType(0, System.Windows.Forms.AnchorStyles)
        Me.ValidateSyntaxBtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ValidateSyntaxBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ValidateSyntax_016
        Me.ValidateSyntaxBtn.Location = New System.Drawing.Point(12, 427)
        Me.ValidateSyntaxBtn.Name = "ValidateSyntaxBtn"
        Me.ValidateSyntaxBtn.Size = New System.Drawing.Size(28, 26)
        Me.ValidateSyntaxBtn.TabIndex = 10010
        Me.ValidateSyntaxBtn.UseVisualStyleBackColor = True
        '
        'ExpressionEditorForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(784, 526)
        Me.Controls.Add(Me.ValidateSyntaxBtn)
        Me.Controls.Add(Me.InsertValueBtn)
        Me.Controls.Add(Me.OkayBtn)
        Me.Controls.Add(Me.CancelBtn)
        Me.Controls.Add(Me.EditorEdt)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.Name = "ExpressionEditorForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Expression Editor"
        Me.InsertValueCmn.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents EditorEdt As QuabeTor.Designer.Ui.CodeEditor
    Friend WithEvents OkayBtn As System.Windows.Forms.Button
    Friend WithEvents CancelBtn As System.Windows.Forms.Button
    Friend WithEvents InsertValueBtn As System.Windows.Forms.Button
    Friend WithEvents InsertValueCmn As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents InsertValueCmn_DatasourceFieldValueItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InsertValueCmn_DatasourceVariableValueItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InsertValueCmn_Separator1Itm As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents InsertValueCmn_ColorItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColorDlg As System.Windows.Forms.ColorDialog
    Friend WithEvents InsertValueCmn_ReportParameterItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InsertValueCmn_ExpressionParameterItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InsertValueCmn_Separator2Itm As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MainTtp As ToolTip
    Friend WithEvents InsertValueCmn_HorizontalAlignmentItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_VerticalAlignmentItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_HorizontalAlignmentItm_LeftItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_HorizontalAlignmentItm_CenteredItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_HorizontalAlignmentItm_RightItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_HorizontalAlignmentItm_JustifiedItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_VerticalAlignmentItm_TopItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_VerticalAlignmentItm_MiddleItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_VerticalAlignmentItm_BottomItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_LineTypeItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_LineTypeItm_SingleSolidItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_LineTypeItm_SingleDashedItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_LineTypeItm_SingleDottedItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_LineTypeItm_DoubleSolidItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_LineTypeItm_NoneItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_DatasourceExpressionResultItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_Separator4Itm As ToolStripSeparator
    Friend WithEvents InsertValueCmn_CultureNameItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_GlobalVariableValueItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_Separator0Itm As ToolStripSeparator
    Friend WithEvents InsertValueCmn_DatasourceObjectTitleItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_DatasourceEmbeddedReportIdItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_DatasourceObjectVisitorUrlItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_LocalVariableValueItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_Separator3Itm As ToolStripSeparator
    Friend WithEvents InsertValueCmn_RepeatedValueItm As ToolStripMenuItem
    Friend WithEvents ValidateSyntaxBtn As Button
    Friend WithEvents InsertValueCmn_DataTableCellTypeItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_DataTableCellTypeItm_DataTopHeaderItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_DataTableCellTypeItm_TotalsTopHeaderItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_DataTableCellTypeItm_SubTotalsTopHeaderItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_DataTableCellTypeItm_DataLeftHeaderItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_DataTableCellTypeItm_TotalsLeftHeaderItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_DataTableCellTypeItm_SubTotalsLeftHeaderItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_DataTableCellTypeItm_DataItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_DataTableCellTypeItm_TotalItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_DataTableCellTypeItm_SubTotalItm As ToolStripMenuItem
    Friend WithEvents InsertValueCmn_DataTableCellTypeItm_FillerItm As ToolStripMenuItem
End Class
End Namespace
