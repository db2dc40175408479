Namespace Ui
  <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
  Partial Class MainForm
    Inherits BaseForm

    ' Finalization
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

    Private components As System.ComponentModel.IContainer

    ' Component designer code
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
      Me.MainTspContainerPnl = New System.Windows.Forms.Panel()
      Me.MainTspBackgroundPnl = New System.Windows.Forms.Panel()
      Me.MainTsp = New System.Windows.Forms.ToolStrip()
      Me.MainTsp_SaveItm = New System.Windows.Forms.ToolStripButton()
      Me.MainTsp_OkayItm = New System.Windows.Forms.ToolStripButton()
      Me.MainTsp_CloseItm = New System.Windows.Forms.ToolStripButton()
      Me.MainTsp_Separator1Itm = New System.Windows.Forms.ToolStripSeparator()
      Me.MainTsp_CreateMicrosoftExcelPreviewItm = New System.Windows.Forms.ToolStripButton()
      Me.MainTsp_CreateMicrosoftPowerPointPreviewItm = New System.Windows.Forms.ToolStripButton()
      Me.MainTsp_CreateMicrosoftWordPreviewItm = New System.Windows.Forms.ToolStripButton()
      Me.MainTsp_CreateHtmlPreviewItm = New System.Windows.Forms.ToolStripButton()
      Me.MainTsp_CreateAdobePdfPreviewItm = New System.Windows.Forms.ToolStripButton()
      Me.MainTsp_CreateCsvPreviewItm = New System.Windows.Forms.ToolStripButton()
      Me.MainTsp_CreateXmlPreviewItm = New System.Windows.Forms.ToolStripButton()
      Me.MainTsp_CreateImagePreviewItm = New System.Windows.Forms.ToolStripDropDownButton()
      Me.MainTsp_CreateImagePreviewItm_CreatePngPreviewItm = New System.Windows.Forms.ToolStripMenuItem()
      Me.MainTsp_CreateImagePreviewItm_CreateBmpPreviewItm = New System.Windows.Forms.ToolStripMenuItem()
      Me.MainTsp_CreateImagePreviewItm_CreateJpegPreviewItm = New System.Windows.Forms.ToolStripMenuItem()
      Me.MainTsp_Separator2Itm = New System.Windows.Forms.ToolStripSeparator()
      Me.MainTsp_RefreshItm = New System.Windows.Forms.ToolStripButton()
      Me.MainTsp_Separator3Itm = New System.Windows.Forms.ToolStripSeparator()
      Me.MainTsp_GlobalVariablesItm = New System.Windows.Forms.ToolStripButton()
      Me.MainTsp_GlobalStylesItm = New System.Windows.Forms.ToolStripButton()
      Me.MainTsp_GlobalModulesItm = New System.Windows.Forms.ToolStripButton()
      Me.MainTsp_Separator4Itm = New System.Windows.Forms.ToolStripSeparator()
      Me.MainTsp_ToggleContentEditorExpansionItm = New System.Windows.Forms.ToolStripButton()
      Me.ContentCxp = New QuabeTor.Designer.Ui.ContentExplorer()
      Me.StatusStp = New System.Windows.Forms.StatusStrip()
      Me.StatusStp_StatusLbl = New System.Windows.Forms.ToolStripStatusLabel()
      Me.Status_StpVersionLbl = New System.Windows.Forms.ToolStripStatusLabel()
      Me.GridTopPnl = New System.Windows.Forms.Panel()
      Me.GridLeftPnl = New System.Windows.Forms.Panel()
      Me.VerticalSpt = New System.Windows.Forms.Splitter()
      Me.GridBottomPnl = New System.Windows.Forms.Panel()
      Me.AdditionalInformationHst = New QuabeTor.Designer.Ui.AdditionalInformationHost()
      Me.HorizontalSpt = New System.Windows.Forms.Splitter()
      Me.GridRightPnl = New System.Windows.Forms.Panel()
      Me.ContentEditorHst = New QuabeTor.Designer.Ui.ContentEditorHost()
      Me.MainTsp_CreateMicrosoftExcelWithMacrosPreviewItm = New System.Windows.Forms.ToolStripButton()
      Me.MainTspContainerPnl.SuspendLayout()
      Me.MainTspBackgroundPnl.SuspendLayout()
      Me.MainTsp.SuspendLayout()
      Me.StatusStp.SuspendLayout()
      Me.GridTopPnl.SuspendLayout()
      Me.GridLeftPnl.SuspendLayout()
      Me.GridBottomPnl.SuspendLayout()
      Me.GridRightPnl.SuspendLayout()
      Me.SuspendLayout()
      '
      'MainTspContainerPnl
      '
      Me.MainTspContainerPnl.BackColor = System.Drawing.SystemColors.ControlDarkDark
      Me.MainTspContainerPnl.Controls.Add(Me.MainTspBackgroundPnl)
      Me.MainTspContainerPnl.Location = New System.Drawing.Point(69, 17)
      Me.MainTspContainerPnl.Name = "MainTspContainerPnl"
      Me.MainTspContainerPnl.Size = New System.Drawing.Size(672, 65)
      Me.MainTspContainerPnl.TabIndex = 2
      '
      'MainTspBackgroundPnl
      '
      Me.MainTspBackgroundPnl.BackColor = System.Drawing.SystemColors.Control
      Me.MainTspBackgroundPnl.Controls.Add(Me.MainTsp)
      Me.MainTspBackgroundPnl.Location = New System.Drawing.Point(3, 0)
      Me.MainTspBackgroundPnl.Name = "MainTspBackgroundPnl"
      Me.MainTspBackgroundPnl.Size = New System.Drawing.Size(594, 55)
      Me.MainTspBackgroundPnl.TabIndex = 0
      '
      'MainTsp
      '
      Me.MainTsp.AutoSize = False
      Me.MainTsp.BackColor = System.Drawing.SystemColors.Control
      Me.MainTsp.Dock = System.Windows.Forms.DockStyle.None
      Me.MainTsp.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
      Me.MainTsp.ImageScalingSize = New System.Drawing.Size(20, 20)
      Me.MainTsp.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MainTsp_SaveItm, Me.MainTsp_OkayItm, Me.MainTsp_CloseItm, Me.MainTsp_Separator1Itm, Me.MainTsp_CreateMicrosoftExcelPreviewItm, Me.MainTsp_CreateMicrosoftExcelWithMacrosPreviewItm, Me.MainTsp_CreateMicrosoftPowerPointPreviewItm, Me.MainTsp_CreateMicrosoftWordPreviewItm, Me.MainTsp_CreateHtmlPreviewItm, Me.MainTsp_CreateAdobePdfPreviewItm, Me.MainTsp_CreateCsvPreviewItm, Me.MainTsp_CreateXmlPreviewItm, Me.MainTsp_CreateImagePreviewItm, Me.MainTsp_Separator2Itm, Me.MainTsp_RefreshItm, Me.MainTsp_Separator3Itm, Me.MainTsp_GlobalVariablesItm, Me.MainTsp_GlobalStylesItm, Me.MainTsp_GlobalModulesItm, Me.MainTsp_Separator4Itm, Me.MainTsp_ToggleContentEditorExpansionItm})
      Me.MainTsp.Location = New System.Drawing.Point(14, 14)
      Me.MainTsp.Name = "MainTsp"
      Me.MainTsp.Padding = New System.Windows.Forms.Padding(40, 3, 1, 3)
      Me.MainTsp.Size = New System.Drawing.Size(536, 32)
      Me.MainTsp.TabIndex = 0
      Me.MainTsp.Text = "ToolStrip1"
      '
      'MainTsp_SaveItm
      '
      Me.MainTsp_SaveItm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.MainTsp_SaveItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Save_016
      Me.MainTsp_SaveItm.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.MainTsp_SaveItm.Name = "MainTsp_SaveItm"
      Me.MainTsp_SaveItm.Size = New System.Drawing.Size(24, 23)
      Me.MainTsp_SaveItm.Text = "ToolStripButton1"
      '
      'MainTsp_OkayItm
      '
      Me.MainTsp_OkayItm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.MainTsp_OkayItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Okay_016
      Me.MainTsp_OkayItm.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.MainTsp_OkayItm.Name = "MainTsp_OkayItm"
      Me.MainTsp_OkayItm.Size = New System.Drawing.Size(24, 23)
      Me.MainTsp_OkayItm.Text = "ToolStripButton2"
      '
      'MainTsp_CloseItm
      '
      Me.MainTsp_CloseItm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.MainTsp_CloseItm.Image = CType(resources.GetObject("MainTsp_CloseItm.Image"), System.Drawing.Image)
      Me.MainTsp_CloseItm.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.MainTsp_CloseItm.Name = "MainTsp_CloseItm"
      Me.MainTsp_CloseItm.Size = New System.Drawing.Size(24, 23)
      Me.MainTsp_CloseItm.Text = "ToolStripButton3"
      '
      'MainTsp_Separator1Itm
      '
      Me.MainTsp_Separator1Itm.Name = "MainTsp_Separator1Itm"
      Me.MainTsp_Separator1Itm.Size = New System.Drawing.Size(6, 26)
      '
      'MainTsp_CreateMicrosoftExcelPreviewItm
      '
      Me.MainTsp_CreateMicrosoftExcelPreviewItm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.MainTsp_CreateMicrosoftExcelPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_MicrosoftExcel_016
      Me.MainTsp_CreateMicrosoftExcelPreviewItm.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.MainTsp_CreateMicrosoftExcelPreviewItm.Name = "MainTsp_CreateMicrosoftExcelPreviewItm"
      Me.MainTsp_CreateMicrosoftExcelPreviewItm.Size = New System.Drawing.Size(24, 23)
      Me.MainTsp_CreateMicrosoftExcelPreviewItm.Text = "ToolStripButton4"
      '
      'MainTsp_CreateMicrosoftPowerPointPreviewItm
      '
      Me.MainTsp_CreateMicrosoftPowerPointPreviewItm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.MainTsp_CreateMicrosoftPowerPointPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_MicrosoftPowerPoint_016
      Me.MainTsp_CreateMicrosoftPowerPointPreviewItm.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.MainTsp_CreateMicrosoftPowerPointPreviewItm.Name = "MainTsp_CreateMicrosoftPowerPointPreviewItm"
      Me.MainTsp_CreateMicrosoftPowerPointPreviewItm.Size = New System.Drawing.Size(24, 23)
      Me.MainTsp_CreateMicrosoftPowerPointPreviewItm.Text = "ToolStripButton5"
      '
      'MainTsp_CreateMicrosoftWordPreviewItm
      '
      Me.MainTsp_CreateMicrosoftWordPreviewItm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.MainTsp_CreateMicrosoftWordPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_MicrosoftWord_016
      Me.MainTsp_CreateMicrosoftWordPreviewItm.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.MainTsp_CreateMicrosoftWordPreviewItm.Name = "MainTsp_CreateMicrosoftWordPreviewItm"
      Me.MainTsp_CreateMicrosoftWordPreviewItm.Size = New System.Drawing.Size(24, 23)
      Me.MainTsp_CreateMicrosoftWordPreviewItm.Text = "ToolStripButton6"
      '
      'MainTsp_CreateHtmlPreviewItm
      '
      Me.MainTsp_CreateHtmlPreviewItm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.MainTsp_CreateHtmlPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_HtmlPage_016
      Me.MainTsp_CreateHtmlPreviewItm.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.MainTsp_CreateHtmlPreviewItm.Name = "MainTsp_CreateHtmlPreviewItm"
      Me.MainTsp_CreateHtmlPreviewItm.Size = New System.Drawing.Size(24, 23)
      Me.MainTsp_CreateHtmlPreviewItm.Text = "ToolStripButton1"
      '
      'MainTsp_CreateAdobePdfPreviewItm
      '
      Me.MainTsp_CreateAdobePdfPreviewItm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.MainTsp_CreateAdobePdfPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Pdf_016
      Me.MainTsp_CreateAdobePdfPreviewItm.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.MainTsp_CreateAdobePdfPreviewItm.Name = "MainTsp_CreateAdobePdfPreviewItm"
      Me.MainTsp_CreateAdobePdfPreviewItm.Size = New System.Drawing.Size(24, 23)
      Me.MainTsp_CreateAdobePdfPreviewItm.Text = "ToolStripButton1"
      '
      'MainTsp_CreateCsvPreviewItm
      '
      Me.MainTsp_CreateCsvPreviewItm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.MainTsp_CreateCsvPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Csv_016
      Me.MainTsp_CreateCsvPreviewItm.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.MainTsp_CreateCsvPreviewItm.Name = "MainTsp_CreateCsvPreviewItm"
      Me.MainTsp_CreateCsvPreviewItm.Size = New System.Drawing.Size(24, 23)
      Me.MainTsp_CreateCsvPreviewItm.Text = "ToolStripButton1"
      '
      'MainTsp_CreateXmlPreviewItm
      '
      Me.MainTsp_CreateXmlPreviewItm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.MainTsp_CreateXmlPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Xml_016
      Me.MainTsp_CreateXmlPreviewItm.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.MainTsp_CreateXmlPreviewItm.Name = "MainTsp_CreateXmlPreviewItm"
      Me.MainTsp_CreateXmlPreviewItm.Size = New System.Drawing.Size(24, 23)
      '
      'MainTsp_CreateImagePreviewItm
      '
      Me.MainTsp_CreateImagePreviewItm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.MainTsp_CreateImagePreviewItm.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MainTsp_CreateImagePreviewItm_CreatePngPreviewItm, Me.MainTsp_CreateImagePreviewItm_CreateBmpPreviewItm, Me.MainTsp_CreateImagePreviewItm_CreateJpegPreviewItm})
      Me.MainTsp_CreateImagePreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Image_016
      Me.MainTsp_CreateImagePreviewItm.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.MainTsp_CreateImagePreviewItm.Name = "MainTsp_CreateImagePreviewItm"
      Me.MainTsp_CreateImagePreviewItm.Size = New System.Drawing.Size(33, 23)
      Me.MainTsp_CreateImagePreviewItm.Text = "ToolStripDropDownButton1"
      '
      'MainTsp_CreateImagePreviewItm_CreatePngPreviewItm
      '
      Me.MainTsp_CreateImagePreviewItm_CreatePngPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Image_016
      Me.MainTsp_CreateImagePreviewItm_CreatePngPreviewItm.Name = "MainTsp_CreateImagePreviewItm_CreatePngPreviewItm"
      Me.MainTsp_CreateImagePreviewItm_CreatePngPreviewItm.Size = New System.Drawing.Size(99, 22)
      Me.MainTsp_CreateImagePreviewItm_CreatePngPreviewItm.Text = "PNG"
      '
      'MainTsp_CreateImagePreviewItm_CreateBmpPreviewItm
      '
      Me.MainTsp_CreateImagePreviewItm_CreateBmpPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Image_016
      Me.MainTsp_CreateImagePreviewItm_CreateBmpPreviewItm.Name = "MainTsp_CreateImagePreviewItm_CreateBmpPreviewItm"
      Me.MainTsp_CreateImagePreviewItm_CreateBmpPreviewItm.Size = New System.Drawing.Size(99, 22)
      Me.MainTsp_CreateImagePreviewItm_CreateBmpPreviewItm.Text = "BMP"
      '
      'MainTsp_CreateImagePreviewItm_CreateJpegPreviewItm
      '
      Me.MainTsp_CreateImagePreviewItm_CreateJpegPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Image_016
      Me.MainTsp_CreateImagePreviewItm_CreateJpegPreviewItm.Name = "MainTsp_CreateImagePreviewItm_CreateJpegPreviewItm"
      Me.MainTsp_CreateImagePreviewItm_CreateJpegPreviewItm.Size = New System.Drawing.Size(99, 22)
      Me.MainTsp_CreateImagePreviewItm_CreateJpegPreviewItm.Text = "JPEG"
      '
      'MainTsp_Separator2Itm
      '
      Me.MainTsp_Separator2Itm.Name = "MainTsp_Separator2Itm"
      Me.MainTsp_Separator2Itm.Size = New System.Drawing.Size(6, 26)
      '
      'MainTsp_RefreshItm
      '
      Me.MainTsp_RefreshItm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.MainTsp_RefreshItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Refresh_016
      Me.MainTsp_RefreshItm.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.MainTsp_RefreshItm.Name = "MainTsp_RefreshItm"
      Me.MainTsp_RefreshItm.Size = New System.Drawing.Size(24, 23)
      Me.MainTsp_RefreshItm.Text = "ToolStripButton1"
      '
      'MainTsp_Separator3Itm
      '
      Me.MainTsp_Separator3Itm.Name = "MainTsp_Separator3Itm"
      Me.MainTsp_Separator3Itm.Size = New System.Drawing.Size(6, 26)
      '
      'MainTsp_GlobalVariablesItm
      '
      Me.MainTsp_GlobalVariablesItm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.MainTsp_GlobalVariablesItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Variable_016
      Me.MainTsp_GlobalVariablesItm.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.MainTsp_GlobalVariablesItm.Name = "MainTsp_GlobalVariablesItm"
      Me.MainTsp_GlobalVariablesItm.Size = New System.Drawing.Size(24, 23)
      Me.MainTsp_GlobalVariablesItm.Text = "ToolStripButton1"
      '
      'MainTsp_GlobalStylesItm
      '
      Me.MainTsp_GlobalStylesItm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.MainTsp_GlobalStylesItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Style_016
      Me.MainTsp_GlobalStylesItm.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.MainTsp_GlobalStylesItm.Name = "MainTsp_GlobalStylesItm"
      Me.MainTsp_GlobalStylesItm.Size = New System.Drawing.Size(24, 23)
      Me.MainTsp_GlobalStylesItm.Text = "ToolStripButton1"
      '
      'MainTsp_GlobalModulesItm
      '
      Me.MainTsp_GlobalModulesItm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.MainTsp_GlobalModulesItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_VbNet_016
      Me.MainTsp_GlobalModulesItm.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.MainTsp_GlobalModulesItm.Name = "MainTsp_GlobalModulesItm"
      Me.MainTsp_GlobalModulesItm.Size = New System.Drawing.Size(24, 23)
      Me.MainTsp_GlobalModulesItm.Text = "ToolStripButton1"
      '
      'MainTsp_Separator4Itm
      '
      Me.MainTsp_Separator4Itm.Name = "MainTsp_Separator4Itm"
      Me.MainTsp_Separator4Itm.Size = New System.Drawing.Size(6, 26)
      '
      'MainTsp_ToggleContentEditorExpansionItm
      '
      Me.MainTsp_ToggleContentEditorExpansionItm.CheckOnClick = True
      Me.MainTsp_ToggleContentEditorExpansionItm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.MainTsp_ToggleContentEditorExpansionItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_ExpandWindow_016
      Me.MainTsp_ToggleContentEditorExpansionItm.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.MainTsp_ToggleContentEditorExpansionItm.Name = "MainTsp_ToggleContentEditorExpansionItm"
      Me.MainTsp_ToggleContentEditorExpansionItm.Size = New System.Drawing.Size(24, 23)
      Me.MainTsp_ToggleContentEditorExpansionItm.Text = "ToolStripButton1"
      '
      'ContentCxp
      '
      Me.ContentCxp.BackColor = System.Drawing.SystemColors.ControlDarkDark
      Me.ContentCxp.Dock = System.Windows.Forms.DockStyle.Fill
      Me.ContentCxp.Location = New System.Drawing.Point(0, 0)
      Me.ContentCxp.Name = "ContentCxp"
      Me.ContentCxp.Size = New System.Drawing.Size(326, 606)
      Me.ContentCxp.TabIndex = 4
      '
      'StatusStp
      '
      Me.StatusStp.AutoSize = False
      Me.StatusStp.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusStp_StatusLbl, Me.Status_StpVersionLbl})
      Me.StatusStp.Location = New System.Drawing.Point(0, 706)
      Me.StatusStp.Name = "StatusStp"
      Me.StatusStp.Size = New System.Drawing.Size(1072, 30)
      Me.StatusStp.SizingGrip = False
      Me.StatusStp.TabIndex = 14
      '
      'StatusStp_StatusLbl
      '
      Me.StatusStp_StatusLbl.BackColor = System.Drawing.SystemColors.Control
      Me.StatusStp_StatusLbl.Margin = New System.Windows.Forms.Padding(5, 3, 0, 2)
      Me.StatusStp_StatusLbl.Name = "StatusStp_StatusLbl"
      Me.StatusStp_StatusLbl.Size = New System.Drawing.Size(932, 25)
      Me.StatusStp_StatusLbl.Spring = True
      Me.StatusStp_StatusLbl.Text = "Ready."
      Me.StatusStp_StatusLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
      '
      'Status_StpVersionLbl
      '
      Me.Status_StpVersionLbl.AutoSize = False
      Me.Status_StpVersionLbl.BackColor = System.Drawing.SystemColors.Control
      Me.Status_StpVersionLbl.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
      Me.Status_StpVersionLbl.BorderStyle = System.Windows.Forms.Border3DStyle.Raised
      Me.Status_StpVersionLbl.Name = "Status_StpVersionLbl"
      Me.Status_StpVersionLbl.Size = New System.Drawing.Size(120, 25)
      Me.Status_StpVersionLbl.Text = "Release 3.0.0 TP1"
      '
      'GridTopPnl
      '
      Me.GridTopPnl.Controls.Add(Me.MainTspContainerPnl)
      Me.GridTopPnl.Dock = System.Windows.Forms.DockStyle.Top
      Me.GridTopPnl.Location = New System.Drawing.Point(0, 0)
      Me.GridTopPnl.Name = "GridTopPnl"
      Me.GridTopPnl.Size = New System.Drawing.Size(1072, 100)
      Me.GridTopPnl.TabIndex = 17
      '
      'GridLeftPnl
      '
      Me.GridLeftPnl.Controls.Add(Me.ContentCxp)
      Me.GridLeftPnl.Dock = System.Windows.Forms.DockStyle.Left
      Me.GridLeftPnl.Location = New System.Drawing.Point(0, 100)
      Me.GridLeftPnl.Name = "GridLeftPnl"
      Me.GridLeftPnl.Size = New System.Drawing.Size(326, 606)
      Me.GridLeftPnl.TabIndex = 18
      '
      'VerticalSpt
      '
      Me.VerticalSpt.Location = New System.Drawing.Point(326, 100)
      Me.VerticalSpt.MinSize = 200
      Me.VerticalSpt.Name = "VerticalSpt"
      Me.VerticalSpt.Size = New System.Drawing.Size(5, 606)
      Me.VerticalSpt.TabIndex = 19
      Me.VerticalSpt.TabStop = False
      '
      'GridBottomPnl
      '
      Me.GridBottomPnl.Controls.Add(Me.AdditionalInformationHst)
      Me.GridBottomPnl.Dock = System.Windows.Forms.DockStyle.Bottom
      Me.GridBottomPnl.Location = New System.Drawing.Point(331, 520)
      Me.GridBottomPnl.Name = "GridBottomPnl"
      Me.GridBottomPnl.Size = New System.Drawing.Size(741, 186)
      Me.GridBottomPnl.TabIndex = 21
      '
      'AdditionalInformationHst
      '
      Me.AdditionalInformationHst.BackColor = System.Drawing.SystemColors.ControlDarkDark
      Me.AdditionalInformationHst.Dock = System.Windows.Forms.DockStyle.Fill
      Me.AdditionalInformationHst.Location = New System.Drawing.Point(0, 0)
      Me.AdditionalInformationHst.Name = "AdditionalInformationHst"
      Me.AdditionalInformationHst.Size = New System.Drawing.Size(741, 186)
      Me.AdditionalInformationHst.TabIndex = 0
      '
      'HorizontalSpt
      '
      Me.HorizontalSpt.Dock = System.Windows.Forms.DockStyle.Bottom
      Me.HorizontalSpt.Location = New System.Drawing.Point(331, 515)
      Me.HorizontalSpt.Name = "HorizontalSpt"
      Me.HorizontalSpt.Size = New System.Drawing.Size(741, 5)
      Me.HorizontalSpt.TabIndex = 22
      Me.HorizontalSpt.TabStop = False
      '
      'GridRightPnl
      '
      Me.GridRightPnl.BackColor = System.Drawing.SystemColors.ControlDark
      Me.GridRightPnl.Controls.Add(Me.ContentEditorHst)
      Me.GridRightPnl.Dock = System.Windows.Forms.DockStyle.Fill
      Me.GridRightPnl.Location = New System.Drawing.Point(331, 100)
      Me.GridRightPnl.Name = "GridRightPnl"
      Me.GridRightPnl.Size = New System.Drawing.Size(741, 415)
      Me.GridRightPnl.TabIndex = 23
      '
      'ContentEditorHst
      '
      Me.ContentEditorHst.BackColor = System.Drawing.SystemColors.ControlDarkDark
      Me.ContentEditorHst.Dock = System.Windows.Forms.DockStyle.Fill
      Me.ContentEditorHst.Location = New System.Drawing.Point(0, 0)
      Me.ContentEditorHst.Name = "ContentEditorHst"
      Me.ContentEditorHst.Size = New System.Drawing.Size(741, 415)
      Me.ContentEditorHst.TabIndex = 5
      '
      'MainTsp_CreateMicrosoftExcelWithMacrosPreviewItm
      '
      Me.MainTsp_CreateMicrosoftExcelWithMacrosPreviewItm.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
      Me.MainTsp_CreateMicrosoftExcelWithMacrosPreviewItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_MicrosoftExcelWithMacros_016
      Me.MainTsp_CreateMicrosoftExcelWithMacrosPreviewItm.ImageTransparentColor = System.Drawing.Color.Magenta
      Me.MainTsp_CreateMicrosoftExcelWithMacrosPreviewItm.Name = "MainTsp_CreateMicrosoftExcelWithMacrosPreviewItm"
      Me.MainTsp_CreateMicrosoftExcelWithMacrosPreviewItm.Size = New System.Drawing.Size(24, 23)
      Me.MainTsp_CreateMicrosoftExcelWithMacrosPreviewItm.Text = "ToolStripButton4"
      '
      'MainForm
      '
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
      Me.BackColor = System.Drawing.SystemColors.ControlDark
      Me.ClientSize = New System.Drawing.Size(1072, 736)
      Me.Controls.Add(Me.GridRightPnl)
      Me.Controls.Add(Me.HorizontalSpt)
      Me.Controls.Add(Me.GridBottomPnl)
      Me.Controls.Add(Me.VerticalSpt)
      Me.Controls.Add(Me.GridLeftPnl)
      Me.Controls.Add(Me.GridTopPnl)
      Me.Controls.Add(Me.StatusStp)
      Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
      Me.Margin = New System.Windows.Forms.Padding(4)
      Me.Name = "MainForm"
      Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
      Me.Text = "Mail & Deploy Designer"
      Me.MainTspContainerPnl.ResumeLayout(False)
      Me.MainTspBackgroundPnl.ResumeLayout(False)
      Me.MainTsp.ResumeLayout(False)
      Me.MainTsp.PerformLayout()
      Me.StatusStp.ResumeLayout(False)
      Me.StatusStp.PerformLayout()
      Me.GridTopPnl.ResumeLayout(False)
      Me.GridLeftPnl.ResumeLayout(False)
      Me.GridBottomPnl.ResumeLayout(False)
      Me.GridRightPnl.ResumeLayout(False)
      Me.ResumeLayout(False)

    End Sub

#Disable Warning IDE1006 ' Naming Styles
    Friend WithEvents MainTspContainerPnl As System.Windows.Forms.Panel
    Friend WithEvents MainTsp As System.Windows.Forms.ToolStrip
    Friend WithEvents MainTsp_SaveItm As System.Windows.Forms.ToolStripButton
    Friend WithEvents MainTsp_OkayItm As System.Windows.Forms.ToolStripButton
    Friend WithEvents MainTsp_CloseItm As System.Windows.Forms.ToolStripButton
    Friend WithEvents MainTspBackgroundPnl As System.Windows.Forms.Panel
    Friend WithEvents ContentCxp As ContentExplorer
    Friend WithEvents MainTsp_CreateMicrosoftExcelPreviewItm As System.Windows.Forms.ToolStripButton
    Friend WithEvents MainTsp_CreateMicrosoftPowerPointPreviewItm As System.Windows.Forms.ToolStripButton
    Friend WithEvents MainTsp_CreateMicrosoftWordPreviewItm As System.Windows.Forms.ToolStripButton
    Friend WithEvents StatusStp As System.Windows.Forms.StatusStrip
    Friend WithEvents StatusStp_StatusLbl As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Status_StpVersionLbl As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents GridTopPnl As System.Windows.Forms.Panel
    Friend WithEvents GridLeftPnl As System.Windows.Forms.Panel
    Friend WithEvents VerticalSpt As System.Windows.Forms.Splitter
    Friend WithEvents GridBottomPnl As System.Windows.Forms.Panel
    Friend WithEvents AdditionalInformationHst As AdditionalInformationHost
    Friend WithEvents HorizontalSpt As System.Windows.Forms.Splitter
    Friend WithEvents GridRightPnl As System.Windows.Forms.Panel
    Friend WithEvents ContentEditorHst As ContentEditorHost
    Friend WithEvents MainTsp_Separator1Itm As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MainTsp_CreateHtmlPreviewItm As System.Windows.Forms.ToolStripButton
    Friend WithEvents MainTsp_CreateAdobePdfPreviewItm As System.Windows.Forms.ToolStripButton
    Friend WithEvents MainTsp_Separator2Itm As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MainTsp_RefreshItm As System.Windows.Forms.ToolStripButton
    Friend WithEvents MainTsp_Separator3Itm As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MainTsp_Separator4Itm As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MainTsp_ToggleContentEditorExpansionItm As System.Windows.Forms.ToolStripButton
    Friend WithEvents MainTsp_GlobalVariablesItm As System.Windows.Forms.ToolStripButton
    Friend WithEvents MainTsp_CreateCsvPreviewItm As System.Windows.Forms.ToolStripButton
    Friend WithEvents MainTsp_GlobalModulesItm As System.Windows.Forms.ToolStripButton
    Friend WithEvents MainTsp_GlobalStylesItm As System.Windows.Forms.ToolStripButton
    Friend WithEvents MainTsp_CreateImagePreviewItm As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents MainTsp_CreateImagePreviewItm_CreatePngPreviewItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTsp_CreateImagePreviewItm_CreateBmpPreviewItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTsp_CreateImagePreviewItm_CreateJpegPreviewItm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MainTsp_CreateXmlPreviewItm As System.Windows.Forms.ToolStripButton
    Friend WithEvents MainTsp_CreateMicrosoftExcelWithMacrosPreviewItm As System.Windows.Forms.ToolStripButton
#Enable Warning IDE1006 ' Naming Styles
  End Class
End Namespace
