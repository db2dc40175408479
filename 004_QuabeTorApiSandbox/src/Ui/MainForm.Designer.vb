Namespace Ui
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Class MainForm
        Inherits System.Windows.Forms.Form

        <System.Diagnostics.DebuggerNonUserCode()>
        Protected Overrides Sub Dispose(disposing As Boolean)
            Try
                If disposing AndAlso components IsNot Nothing Then
                    components.Dispose()
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        Private components As System.ComponentModel.IContainer

        '     <summary>
        '     Required method for Designer support - do not modify
        '     the contents of this method with the code editor.
        '     </summary>
        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container()
            Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
            Me.CreateRequestGrp = New System.Windows.Forms.GroupBox()
            Me.CreateRequestGrp_DescriptionLbl = New System.Windows.Forms.Label()
            Me.CreateRequestGrp_SendRequestBtn = New System.Windows.Forms.Button()
            Me.CreateRequestGrp_POSTDataFld = New System.Windows.Forms.TextBox()
            Me.CreateRequestGrp_POSTDataLbl = New System.Windows.Forms.Label()
            Me.CreateRequestGrp_ParameterValue5Fld = New System.Windows.Forms.TextBox()
            Me.CreateRequestGrp_ParameterName5Fld = New System.Windows.Forms.ComboBox()
            Me.CreateRequestGrp_ParameterValue4Fld = New System.Windows.Forms.TextBox()
            Me.CreateRequestGrp_ParameterName4Fld = New System.Windows.Forms.ComboBox()
            Me.CreateRequestGrp_ParameterValue3Fld = New System.Windows.Forms.TextBox()
            Me.CreateRequestGrp_ParameterName3Fld = New System.Windows.Forms.ComboBox()
            Me.CreateRequestGrp_ParameterValue2Fld = New System.Windows.Forms.TextBox()
            Me.CreateRequestGrp_ParameterName2Fld = New System.Windows.Forms.ComboBox()
            Me.CreateRequestGrp_ParameterValue1Fld = New System.Windows.Forms.TextBox()
            Me.CreateRequestGrp_ParameterName1Fld = New System.Windows.Forms.ComboBox()
            Me.CreateRequestGrp_ParametersLbl = New System.Windows.Forms.Label()
            Me.CreateRequestGrp_MethodFld = New System.Windows.Forms.ComboBox()
            Me.CreateRequestGrp_MethodLbl = New System.Windows.Forms.Label()
            Me.CreateRequestGrp_RequestDataUnderlinePnl = New System.Windows.Forms.Panel()
            Me.CreateRequestGrp_RequestDataLbl = New System.Windows.Forms.Label()
            Me.CreateRequestGrp_AccessKeyLbl = New System.Windows.Forms.Label()
            Me.CreateRequestGrp_AccessKeyFld = New System.Windows.Forms.TextBox()
            Me.CreateRequestGrp_ConnectionSettingsUnderlinePnl = New System.Windows.Forms.Panel()
            Me.CreateRequestGrp_ServiceUrlLbl = New System.Windows.Forms.Label()
            Me.CreateRequestGrp_ServiceUrlFld = New System.Windows.Forms.TextBox()
            Me.CreateRequestGrp_ConnectionSettingsLbl = New System.Windows.Forms.Label()
            Me.GroupBox1 = New System.Windows.Forms.GroupBox()
            Me.RequestHistoryGrp_ResultFld = New System.Windows.Forms.TextBox()
            Me.RequestHistoryGrp_ResultLbl = New System.Windows.Forms.Label()
            Me.RequestHistoryGrp_POSTDataFld = New System.Windows.Forms.TextBox()
            Me.RequestHistoryGrp_POSTDataLbl = New System.Windows.Forms.Label()
            Me.RequestHistoryGrp_UrlLbl = New System.Windows.Forms.Label()
            Me.RequestHistoryGrp_UrlFld = New System.Windows.Forms.TextBox()
            Me.RequestHistoryGrp_RequestsLvw = New System.Windows.Forms.ListView()
            Me.RequestHistoryGrp_RequestsLvw_ImageClm = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
            Me.RequestHistoryGrp_RequestsLvw_MethodClm = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
            Me.RequestHistoryGrp_RequestsLvw_UrlClm = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
            Me.RequestHistoryGrp_RequestsLvw_DurationClm = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
            Me.ImagesIlt = New System.Windows.Forms.ImageList(Me.components)
            Me.CreateRequestGrp.SuspendLayout()
            Me.GroupBox1.SuspendLayout()
            Me.SuspendLayout()
            '
            'CreateRequestGrp
            '
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_DescriptionLbl)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_SendRequestBtn)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_POSTDataFld)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_POSTDataLbl)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_ParameterValue5Fld)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_ParameterName5Fld)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_ParameterValue4Fld)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_ParameterName4Fld)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_ParameterValue3Fld)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_ParameterName3Fld)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_ParameterValue2Fld)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_ParameterName2Fld)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_ParameterValue1Fld)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_ParameterName1Fld)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_ParametersLbl)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_MethodFld)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_MethodLbl)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_RequestDataUnderlinePnl)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_RequestDataLbl)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_AccessKeyLbl)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_AccessKeyFld)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_ConnectionSettingsUnderlinePnl)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_ServiceUrlLbl)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_ServiceUrlFld)
            Me.CreateRequestGrp.Controls.Add(Me.CreateRequestGrp_ConnectionSettingsLbl)
            Me.CreateRequestGrp.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp.ForeColor = System.Drawing.Color.FromArgb(CType(CType(12, Byte), Integer), CType(CType(46, Byte), Integer), CType(CType(76, Byte), Integer))
            Me.CreateRequestGrp.Location = New System.Drawing.Point(12, 12)
            Me.CreateRequestGrp.Name = "CreateRequestGrp"
            Me.CreateRequestGrp.Padding = New System.Windows.Forms.Padding(20)
            Me.CreateRequestGrp.Size = New System.Drawing.Size(448, 663)
            Me.CreateRequestGrp.TabIndex = 0
            Me.CreateRequestGrp.TabStop = False
            Me.CreateRequestGrp.Text = "Create Request"
            '
            'CreateRequestGrp_DescriptionLbl
            '
            Me.CreateRequestGrp_DescriptionLbl.BackColor = System.Drawing.SystemColors.Control
            Me.CreateRequestGrp_DescriptionLbl.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
            Me.CreateRequestGrp_DescriptionLbl.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_DescriptionLbl.ForeColor = System.Drawing.SystemColors.ControlText
            Me.CreateRequestGrp_DescriptionLbl.Location = New System.Drawing.Point(26, 224)
            Me.CreateRequestGrp_DescriptionLbl.Name = "CreateRequestGrp_DescriptionLbl"
            Me.CreateRequestGrp_DescriptionLbl.Size = New System.Drawing.Size(399, 45)
            Me.CreateRequestGrp_DescriptionLbl.TabIndex = 30
            '
            'CreateRequestGrp_SendRequestBtn
            '
            Me.CreateRequestGrp_SendRequestBtn.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_SendRequestBtn.ForeColor = System.Drawing.SystemColors.ControlText
            Me.CreateRequestGrp_SendRequestBtn.Location = New System.Drawing.Point(26, 629)
            Me.CreateRequestGrp_SendRequestBtn.Name = "CreateRequestGrp_SendRequestBtn"
            Me.CreateRequestGrp_SendRequestBtn.Size = New System.Drawing.Size(399, 23)
            Me.CreateRequestGrp_SendRequestBtn.TabIndex = 29
            Me.CreateRequestGrp_SendRequestBtn.Text = "Send Request"
            Me.CreateRequestGrp_SendRequestBtn.UseVisualStyleBackColor = True
            '
            'CreateRequestGrp_POSTDataFld
            '
            Me.CreateRequestGrp_POSTDataFld.Font = New System.Drawing.Font("Consolas", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_POSTDataFld.Location = New System.Drawing.Point(26, 478)
            Me.CreateRequestGrp_POSTDataFld.MaxLength = Integer.MaxValue
            Me.CreateRequestGrp_POSTDataFld.Multiline = True
            Me.CreateRequestGrp_POSTDataFld.Name = "CreateRequestGrp_POSTDataFld"
            Me.CreateRequestGrp_POSTDataFld.ScrollBars = System.Windows.Forms.ScrollBars.Both
            Me.CreateRequestGrp_POSTDataFld.Size = New System.Drawing.Size(399, 145)
            Me.CreateRequestGrp_POSTDataFld.TabIndex = 28
            Me.CreateRequestGrp_POSTDataFld.WordWrap = False
            '
            'CreateRequestGrp_POSTDataLbl
            '
            Me.CreateRequestGrp_POSTDataLbl.AutoSize = True
            Me.CreateRequestGrp_POSTDataLbl.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_POSTDataLbl.ForeColor = System.Drawing.SystemColors.ControlText
            Me.CreateRequestGrp_POSTDataLbl.Location = New System.Drawing.Point(23, 460)
            Me.CreateRequestGrp_POSTDataLbl.Name = "CreateRequestGrp_POSTDataLbl"
            Me.CreateRequestGrp_POSTDataLbl.Size = New System.Drawing.Size(65, 15)
            Me.CreateRequestGrp_POSTDataLbl.TabIndex = 27
            Me.CreateRequestGrp_POSTDataLbl.Text = "POST Data:"
            '
            'CreateRequestGrp_ParameterValue5Fld
            '
            Me.CreateRequestGrp_ParameterValue5Fld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_ParameterValue5Fld.ForeColor = System.Drawing.SystemColors.ControlText
            Me.CreateRequestGrp_ParameterValue5Fld.Location = New System.Drawing.Point(191, 418)
            Me.CreateRequestGrp_ParameterValue5Fld.Name = "CreateRequestGrp_ParameterValue5Fld"
            Me.CreateRequestGrp_ParameterValue5Fld.Size = New System.Drawing.Size(234, 23)
            Me.CreateRequestGrp_ParameterValue5Fld.TabIndex = 24
            '
            'CreateRequestGrp_ParameterName5Fld
            '
            Me.CreateRequestGrp_ParameterName5Fld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_ParameterName5Fld.FormattingEnabled = True
            Me.CreateRequestGrp_ParameterName5Fld.Location = New System.Drawing.Point(26, 418)
            Me.CreateRequestGrp_ParameterName5Fld.Name = "CreateRequestGrp_ParameterName5Fld"
            Me.CreateRequestGrp_ParameterName5Fld.Size = New System.Drawing.Size(159, 23)
            Me.CreateRequestGrp_ParameterName5Fld.TabIndex = 23
            '
            'CreateRequestGrp_ParameterValue4Fld
            '
            Me.CreateRequestGrp_ParameterValue4Fld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_ParameterValue4Fld.ForeColor = System.Drawing.SystemColors.ControlText
            Me.CreateRequestGrp_ParameterValue4Fld.Location = New System.Drawing.Point(191, 389)
            Me.CreateRequestGrp_ParameterValue4Fld.Name = "CreateRequestGrp_ParameterValue4Fld"
            Me.CreateRequestGrp_ParameterValue4Fld.Size = New System.Drawing.Size(234, 23)
            Me.CreateRequestGrp_ParameterValue4Fld.TabIndex = 22
            '
            'CreateRequestGrp_ParameterName4Fld
            '
            Me.CreateRequestGrp_ParameterName4Fld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_ParameterName4Fld.FormattingEnabled = True
            Me.CreateRequestGrp_ParameterName4Fld.Location = New System.Drawing.Point(26, 389)
            Me.CreateRequestGrp_ParameterName4Fld.Name = "CreateRequestGrp_ParameterName4Fld"
            Me.CreateRequestGrp_ParameterName4Fld.Size = New System.Drawing.Size(159, 23)
            Me.CreateRequestGrp_ParameterName4Fld.TabIndex = 21
            '
            'CreateRequestGrp_ParameterValue3Fld
            '
            Me.CreateRequestGrp_ParameterValue3Fld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_ParameterValue3Fld.ForeColor = System.Drawing.SystemColors.ControlText
            Me.CreateRequestGrp_ParameterValue3Fld.Location = New System.Drawing.Point(191, 360)
            Me.CreateRequestGrp_ParameterValue3Fld.Name = "CreateRequestGrp_ParameterValue3Fld"
            Me.CreateRequestGrp_ParameterValue3Fld.Size = New System.Drawing.Size(234, 23)
            Me.CreateRequestGrp_ParameterValue3Fld.TabIndex = 20
            '
            'CreateRequestGrp_ParameterName3Fld
            '
            Me.CreateRequestGrp_ParameterName3Fld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_ParameterName3Fld.FormattingEnabled = True
            Me.CreateRequestGrp_ParameterName3Fld.Location = New System.Drawing.Point(26, 360)
            Me.CreateRequestGrp_ParameterName3Fld.Name = "CreateRequestGrp_ParameterName3Fld"
            Me.CreateRequestGrp_ParameterName3Fld.Size = New System.Drawing.Size(159, 23)
            Me.CreateRequestGrp_ParameterName3Fld.TabIndex = 19
            '
            'CreateRequestGrp_ParameterValue2Fld
            '
            Me.CreateRequestGrp_ParameterValue2Fld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_ParameterValue2Fld.ForeColor = System.Drawing.SystemColors.ControlText
            Me.CreateRequestGrp_ParameterValue2Fld.Location = New System.Drawing.Point(191, 331)
            Me.CreateRequestGrp_ParameterValue2Fld.Name = "CreateRequestGrp_ParameterValue2Fld"
            Me.CreateRequestGrp_ParameterValue2Fld.Size = New System.Drawing.Size(234, 23)
            Me.CreateRequestGrp_ParameterValue2Fld.TabIndex = 18
            '
            'CreateRequestGrp_ParameterName2Fld
            '
            Me.CreateRequestGrp_ParameterName2Fld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_ParameterName2Fld.FormattingEnabled = True
            Me.CreateRequestGrp_ParameterName2Fld.Location = New System.Drawing.Point(26, 331)
            Me.CreateRequestGrp_ParameterName2Fld.Name = "CreateRequestGrp_ParameterName2Fld"
            Me.CreateRequestGrp_ParameterName2Fld.Size = New System.Drawing.Size(159, 23)
            Me.CreateRequestGrp_ParameterName2Fld.TabIndex = 17
            '
            'CreateRequestGrp_ParameterValue1Fld
            '
            Me.CreateRequestGrp_ParameterValue1Fld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_ParameterValue1Fld.ForeColor = System.Drawing.SystemColors.ControlText
            Me.CreateRequestGrp_ParameterValue1Fld.Location = New System.Drawing.Point(191, 302)
            Me.CreateRequestGrp_ParameterValue1Fld.Name = "CreateRequestGrp_ParameterValue1Fld"
            Me.CreateRequestGrp_ParameterValue1Fld.Size = New System.Drawing.Size(234, 23)
            Me.CreateRequestGrp_ParameterValue1Fld.TabIndex = 16
            '
            'CreateRequestGrp_ParameterName1Fld
            '
            Me.CreateRequestGrp_ParameterName1Fld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_ParameterName1Fld.FormattingEnabled = True
            Me.CreateRequestGrp_ParameterName1Fld.Location = New System.Drawing.Point(26, 302)
            Me.CreateRequestGrp_ParameterName1Fld.Name = "CreateRequestGrp_ParameterName1Fld"
            Me.CreateRequestGrp_ParameterName1Fld.Size = New System.Drawing.Size(159, 23)
            Me.CreateRequestGrp_ParameterName1Fld.TabIndex = 15
            '
            'CreateRequestGrp_ParametersLbl
            '
            Me.CreateRequestGrp_ParametersLbl.AutoSize = True
            Me.CreateRequestGrp_ParametersLbl.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_ParametersLbl.ForeColor = System.Drawing.SystemColors.ControlText
            Me.CreateRequestGrp_ParametersLbl.Location = New System.Drawing.Point(23, 284)
            Me.CreateRequestGrp_ParametersLbl.Name = "CreateRequestGrp_ParametersLbl"
            Me.CreateRequestGrp_ParametersLbl.Size = New System.Drawing.Size(69, 15)
            Me.CreateRequestGrp_ParametersLbl.TabIndex = 14
            Me.CreateRequestGrp_ParametersLbl.Text = "Parameters:"
            '
            'CreateRequestGrp_MethodFld
            '
            Me.CreateRequestGrp_MethodFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
            Me.CreateRequestGrp_MethodFld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_MethodFld.ForeColor = System.Drawing.SystemColors.ControlText
            Me.CreateRequestGrp_MethodFld.FormattingEnabled = True
            Me.CreateRequestGrp_MethodFld.Items.AddRange(New Object() {"JSON", "XML"})
            Me.CreateRequestGrp_MethodFld.Location = New System.Drawing.Point(145, 197)
            Me.CreateRequestGrp_MethodFld.Name = "CreateRequestGrp_MethodFld"
            Me.CreateRequestGrp_MethodFld.Size = New System.Drawing.Size(280, 23)
            Me.CreateRequestGrp_MethodFld.TabIndex = 13
            '
            'CreateRequestGrp_MethodLbl
            '
            Me.CreateRequestGrp_MethodLbl.AutoSize = True
            Me.CreateRequestGrp_MethodLbl.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_MethodLbl.ForeColor = System.Drawing.SystemColors.ControlText
            Me.CreateRequestGrp_MethodLbl.Location = New System.Drawing.Point(23, 200)
            Me.CreateRequestGrp_MethodLbl.Name = "CreateRequestGrp_MethodLbl"
            Me.CreateRequestGrp_MethodLbl.Size = New System.Drawing.Size(52, 15)
            Me.CreateRequestGrp_MethodLbl.TabIndex = 12
            Me.CreateRequestGrp_MethodLbl.Text = "Method:"
            '
            'CreateRequestGrp_RequestDataUnderlinePnl
            '
            Me.CreateRequestGrp_RequestDataUnderlinePnl.BackColor = System.Drawing.Color.FromArgb(CType(CType(12, Byte), Integer), CType(CType(46, Byte), Integer), CType(CType(76, Byte), Integer))
            Me.CreateRequestGrp_RequestDataUnderlinePnl.Location = New System.Drawing.Point(26, 172)
            Me.CreateRequestGrp_RequestDataUnderlinePnl.Name = "CreateRequestGrp_RequestDataUnderlinePnl"
            Me.CreateRequestGrp_RequestDataUnderlinePnl.Size = New System.Drawing.Size(399, 1)
            Me.CreateRequestGrp_RequestDataUnderlinePnl.TabIndex = 11
            '
            'CreateRequestGrp_RequestDataLbl
            '
            Me.CreateRequestGrp_RequestDataLbl.AutoSize = True
            Me.CreateRequestGrp_RequestDataLbl.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_RequestDataLbl.Location = New System.Drawing.Point(23, 156)
            Me.CreateRequestGrp_RequestDataLbl.Name = "CreateRequestGrp_RequestDataLbl"
            Me.CreateRequestGrp_RequestDataLbl.Size = New System.Drawing.Size(92, 15)
            Me.CreateRequestGrp_RequestDataLbl.TabIndex = 10
            Me.CreateRequestGrp_RequestDataLbl.Text = "REQUEST DATA"
            '
            'CreateRequestGrp_AccessKeyLbl
            '
            Me.CreateRequestGrp_AccessKeyLbl.AutoSize = True
            Me.CreateRequestGrp_AccessKeyLbl.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_AccessKeyLbl.ForeColor = System.Drawing.SystemColors.ControlText
            Me.CreateRequestGrp_AccessKeyLbl.Location = New System.Drawing.Point(23, 113)
            Me.CreateRequestGrp_AccessKeyLbl.Name = "CreateRequestGrp_AccessKeyLbl"
            Me.CreateRequestGrp_AccessKeyLbl.Size = New System.Drawing.Size(68, 15)
            Me.CreateRequestGrp_AccessKeyLbl.TabIndex = 9
            Me.CreateRequestGrp_AccessKeyLbl.Text = "Access Key:"
            '
            'CreateRequestGrp_AccessKeyFld
            '
            Me.CreateRequestGrp_AccessKeyFld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_AccessKeyFld.ForeColor = System.Drawing.SystemColors.ControlText
            Me.CreateRequestGrp_AccessKeyFld.Location = New System.Drawing.Point(145, 109)
            Me.CreateRequestGrp_AccessKeyFld.Name = "CreateRequestGrp_AccessKeyFld"
            Me.CreateRequestGrp_AccessKeyFld.Size = New System.Drawing.Size(280, 23)
            Me.CreateRequestGrp_AccessKeyFld.TabIndex = 8
            '
            'CreateRequestGrp_ConnectionSettingsUnderlinePnl
            '
            Me.CreateRequestGrp_ConnectionSettingsUnderlinePnl.BackColor = System.Drawing.Color.FromArgb(CType(CType(12, Byte), Integer), CType(CType(46, Byte), Integer), CType(CType(76, Byte), Integer))
            Me.CreateRequestGrp_ConnectionSettingsUnderlinePnl.Location = New System.Drawing.Point(26, 54)
            Me.CreateRequestGrp_ConnectionSettingsUnderlinePnl.Name = "CreateRequestGrp_ConnectionSettingsUnderlinePnl"
            Me.CreateRequestGrp_ConnectionSettingsUnderlinePnl.Size = New System.Drawing.Size(399, 1)
            Me.CreateRequestGrp_ConnectionSettingsUnderlinePnl.TabIndex = 3
            '
            'CreateRequestGrp_ServiceUrlLbl
            '
            Me.CreateRequestGrp_ServiceUrlLbl.AutoSize = True
            Me.CreateRequestGrp_ServiceUrlLbl.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_ServiceUrlLbl.ForeColor = System.Drawing.SystemColors.ControlText
            Me.CreateRequestGrp_ServiceUrlLbl.Location = New System.Drawing.Point(23, 84)
            Me.CreateRequestGrp_ServiceUrlLbl.Name = "CreateRequestGrp_ServiceUrlLbl"
            Me.CreateRequestGrp_ServiceUrlLbl.Size = New System.Drawing.Size(71, 15)
            Me.CreateRequestGrp_ServiceUrlLbl.TabIndex = 2
            Me.CreateRequestGrp_ServiceUrlLbl.Text = "Service URL:"
            '
            'CreateRequestGrp_ServiceUrlFld
            '
            Me.CreateRequestGrp_ServiceUrlFld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_ServiceUrlFld.ForeColor = System.Drawing.SystemColors.ControlText
            Me.CreateRequestGrp_ServiceUrlFld.Location = New System.Drawing.Point(145, 80)
            Me.CreateRequestGrp_ServiceUrlFld.Name = "CreateRequestGrp_ServiceUrlFld"
            Me.CreateRequestGrp_ServiceUrlFld.Size = New System.Drawing.Size(280, 23)
            Me.CreateRequestGrp_ServiceUrlFld.TabIndex = 1
            '
            'CreateRequestGrp_ConnectionSettingsLbl
            '
            Me.CreateRequestGrp_ConnectionSettingsLbl.AutoSize = True
            Me.CreateRequestGrp_ConnectionSettingsLbl.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.CreateRequestGrp_ConnectionSettingsLbl.Location = New System.Drawing.Point(23, 38)
            Me.CreateRequestGrp_ConnectionSettingsLbl.Name = "CreateRequestGrp_ConnectionSettingsLbl"
            Me.CreateRequestGrp_ConnectionSettingsLbl.Size = New System.Drawing.Size(142, 15)
            Me.CreateRequestGrp_ConnectionSettingsLbl.TabIndex = 0
            Me.CreateRequestGrp_ConnectionSettingsLbl.Text = "CONNECTION SETTINGS"
            '
            'GroupBox1
            '
            Me.GroupBox1.Controls.Add(Me.RequestHistoryGrp_ResultFld)
            Me.GroupBox1.Controls.Add(Me.RequestHistoryGrp_ResultLbl)
            Me.GroupBox1.Controls.Add(Me.RequestHistoryGrp_POSTDataFld)
            Me.GroupBox1.Controls.Add(Me.RequestHistoryGrp_POSTDataLbl)
            Me.GroupBox1.Controls.Add(Me.RequestHistoryGrp_UrlLbl)
            Me.GroupBox1.Controls.Add(Me.RequestHistoryGrp_UrlFld)
            Me.GroupBox1.Controls.Add(Me.RequestHistoryGrp_RequestsLvw)
            Me.GroupBox1.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold)
            Me.GroupBox1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(12, Byte), Integer), CType(CType(46, Byte), Integer), CType(CType(76, Byte), Integer))
            Me.GroupBox1.Location = New System.Drawing.Point(466, 12)
            Me.GroupBox1.Name = "GroupBox1"
            Me.GroupBox1.Padding = New System.Windows.Forms.Padding(20)
            Me.GroupBox1.Size = New System.Drawing.Size(806, 663)
            Me.GroupBox1.TabIndex = 1
            Me.GroupBox1.TabStop = False
            Me.GroupBox1.Text = "Request History && Details"
            '
            'RequestHistoryGrp_ResultFld
            '
            Me.RequestHistoryGrp_ResultFld.BackColor = System.Drawing.SystemColors.Window
            Me.RequestHistoryGrp_ResultFld.Font = New System.Drawing.Font("Consolas", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.RequestHistoryGrp_ResultFld.Location = New System.Drawing.Point(408, 343)
            Me.RequestHistoryGrp_ResultFld.Multiline = True
            Me.RequestHistoryGrp_ResultFld.Name = "RequestHistoryGrp_ResultFld"
            Me.RequestHistoryGrp_ResultFld.ReadOnly = True
            Me.RequestHistoryGrp_ResultFld.ScrollBars = System.Windows.Forms.ScrollBars.Both
            Me.RequestHistoryGrp_ResultFld.Size = New System.Drawing.Size(375, 309)
            Me.RequestHistoryGrp_ResultFld.TabIndex = 33
            Me.RequestHistoryGrp_ResultFld.WordWrap = False
            '
            'RequestHistoryGrp_ResultLbl
            '
            Me.RequestHistoryGrp_ResultLbl.AutoSize = True
            Me.RequestHistoryGrp_ResultLbl.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.RequestHistoryGrp_ResultLbl.ForeColor = System.Drawing.SystemColors.ControlText
            Me.RequestHistoryGrp_ResultLbl.Location = New System.Drawing.Point(405, 325)
            Me.RequestHistoryGrp_ResultLbl.Name = "RequestHistoryGrp_ResultLbl"
            Me.RequestHistoryGrp_ResultLbl.Size = New System.Drawing.Size(42, 15)
            Me.RequestHistoryGrp_ResultLbl.TabIndex = 32
            Me.RequestHistoryGrp_ResultLbl.Text = "Result:"
            '
            'RequestHistoryGrp_POSTDataFld
            '
            Me.RequestHistoryGrp_POSTDataFld.BackColor = System.Drawing.SystemColors.Window
            Me.RequestHistoryGrp_POSTDataFld.Font = New System.Drawing.Font("Consolas", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.RequestHistoryGrp_POSTDataFld.Location = New System.Drawing.Point(23, 343)
            Me.RequestHistoryGrp_POSTDataFld.Multiline = True
            Me.RequestHistoryGrp_POSTDataFld.Name = "RequestHistoryGrp_POSTDataFld"
            Me.RequestHistoryGrp_POSTDataFld.ReadOnly = True
            Me.RequestHistoryGrp_POSTDataFld.ScrollBars = System.Windows.Forms.ScrollBars.Both
            Me.RequestHistoryGrp_POSTDataFld.Size = New System.Drawing.Size(375, 309)
            Me.RequestHistoryGrp_POSTDataFld.TabIndex = 31
            Me.RequestHistoryGrp_POSTDataFld.WordWrap = False
            '
            'RequestHistoryGrp_POSTDataLbl
            '
            Me.RequestHistoryGrp_POSTDataLbl.AutoSize = True
            Me.RequestHistoryGrp_POSTDataLbl.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.RequestHistoryGrp_POSTDataLbl.ForeColor = System.Drawing.SystemColors.ControlText
            Me.RequestHistoryGrp_POSTDataLbl.Location = New System.Drawing.Point(20, 325)
            Me.RequestHistoryGrp_POSTDataLbl.Name = "RequestHistoryGrp_POSTDataLbl"
            Me.RequestHistoryGrp_POSTDataLbl.Size = New System.Drawing.Size(65, 15)
            Me.RequestHistoryGrp_POSTDataLbl.TabIndex = 30
            Me.RequestHistoryGrp_POSTDataLbl.Text = "POST Data:"
            '
            'RequestHistoryGrp_UrlLbl
            '
            Me.RequestHistoryGrp_UrlLbl.AutoSize = True
            Me.RequestHistoryGrp_UrlLbl.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.RequestHistoryGrp_UrlLbl.ForeColor = System.Drawing.SystemColors.ControlText
            Me.RequestHistoryGrp_UrlLbl.Location = New System.Drawing.Point(20, 293)
            Me.RequestHistoryGrp_UrlLbl.Name = "RequestHistoryGrp_UrlLbl"
            Me.RequestHistoryGrp_UrlLbl.Size = New System.Drawing.Size(31, 15)
            Me.RequestHistoryGrp_UrlLbl.TabIndex = 4
            Me.RequestHistoryGrp_UrlLbl.Text = "URL:"
            '
            'RequestHistoryGrp_UrlFld
            '
            Me.RequestHistoryGrp_UrlFld.BackColor = System.Drawing.SystemColors.Window
            Me.RequestHistoryGrp_UrlFld.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.RequestHistoryGrp_UrlFld.ForeColor = System.Drawing.SystemColors.ControlText
            Me.RequestHistoryGrp_UrlFld.Location = New System.Drawing.Point(57, 289)
            Me.RequestHistoryGrp_UrlFld.Name = "RequestHistoryGrp_UrlFld"
            Me.RequestHistoryGrp_UrlFld.ReadOnly = True
            Me.RequestHistoryGrp_UrlFld.Size = New System.Drawing.Size(726, 23)
            Me.RequestHistoryGrp_UrlFld.TabIndex = 3
            '
            'RequestHistoryGrp_RequestsLvw
            '
            Me.RequestHistoryGrp_RequestsLvw.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.RequestHistoryGrp_RequestsLvw_ImageClm, Me.RequestHistoryGrp_RequestsLvw_MethodClm, Me.RequestHistoryGrp_RequestsLvw_UrlClm, Me.RequestHistoryGrp_RequestsLvw_DurationClm})
            Me.RequestHistoryGrp_RequestsLvw.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.RequestHistoryGrp_RequestsLvw.FullRowSelect = True
            Me.RequestHistoryGrp_RequestsLvw.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
            Me.RequestHistoryGrp_RequestsLvw.HideSelection = False
            Me.RequestHistoryGrp_RequestsLvw.Location = New System.Drawing.Point(23, 41)
            Me.RequestHistoryGrp_RequestsLvw.Name = "RequestHistoryGrp_RequestsLvw"
            Me.RequestHistoryGrp_RequestsLvw.Size = New System.Drawing.Size(760, 242)
            Me.RequestHistoryGrp_RequestsLvw.SmallImageList = Me.ImagesIlt
            Me.RequestHistoryGrp_RequestsLvw.TabIndex = 1
            Me.RequestHistoryGrp_RequestsLvw.UseCompatibleStateImageBehavior = False
            Me.RequestHistoryGrp_RequestsLvw.View = System.Windows.Forms.View.Details
            '
            'RequestHistoryGrp_RequestsLvw_ImageClm
            '
            Me.RequestHistoryGrp_RequestsLvw_ImageClm.Text = ""
            Me.RequestHistoryGrp_RequestsLvw_ImageClm.Width = 30
            '
            'RequestHistoryGrp_RequestsLvw_MethodClm
            '
            Me.RequestHistoryGrp_RequestsLvw_MethodClm.Text = "Method"
            Me.RequestHistoryGrp_RequestsLvw_MethodClm.Width = 200
            '
            'RequestHistoryGrp_RequestsLvw_UrlClm
            '
            Me.RequestHistoryGrp_RequestsLvw_UrlClm.Text = "URL"
            Me.RequestHistoryGrp_RequestsLvw_UrlClm.Width = 375
            '
            'RequestHistoryGrp_RequestsLvw_DurationClm
            '
            Me.RequestHistoryGrp_RequestsLvw_DurationClm.Text = "Duration"
            Me.RequestHistoryGrp_RequestsLvw_DurationClm.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
            Me.RequestHistoryGrp_RequestsLvw_DurationClm.Width = 115
            '
            'ImagesIlt
            '
            Me.ImagesIlt.ImageStream = CType(resources.GetObject("ImagesIlt.ImageStream"), System.Windows.Forms.ImageListStreamer)
            Me.ImagesIlt.TransparentColor = System.Drawing.Color.Transparent
            Me.ImagesIlt.Images.SetKeyName(0, "Image.016.Success")
            Me.ImagesIlt.Images.SetKeyName(1, "Image.016.Error")
            '
            'MainForm
            '
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
            Me.ClientSize = New System.Drawing.Size(1284, 711)
            Me.Controls.Add(Me.GroupBox1)
            Me.Controls.Add(Me.CreateRequestGrp)
            Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
            Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
            Me.Name = "MainForm"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = "Mail & Deploy API Sandbox"
            Me.CreateRequestGrp.ResumeLayout(False)
            Me.CreateRequestGrp.PerformLayout()
            Me.GroupBox1.ResumeLayout(False)
            Me.GroupBox1.PerformLayout()
            Me.ResumeLayout(False)

        End Sub
        Friend WithEvents CreateRequestGrp As System.Windows.Forms.GroupBox
        Friend WithEvents CreateRequestGrp_ConnectionSettingsUnderlinePnl As System.Windows.Forms.Panel
        Friend WithEvents CreateRequestGrp_ServiceUrlLbl As System.Windows.Forms.Label
        Friend WithEvents CreateRequestGrp_ServiceUrlFld As System.Windows.Forms.TextBox
        Friend WithEvents CreateRequestGrp_ConnectionSettingsLbl As System.Windows.Forms.Label
        Friend WithEvents CreateRequestGrp_AccessKeyLbl As System.Windows.Forms.Label
        Friend WithEvents CreateRequestGrp_AccessKeyFld As System.Windows.Forms.TextBox
        Friend WithEvents CreateRequestGrp_RequestDataUnderlinePnl As System.Windows.Forms.Panel
        Friend WithEvents CreateRequestGrp_RequestDataLbl As System.Windows.Forms.Label
        Friend WithEvents CreateRequestGrp_MethodFld As System.Windows.Forms.ComboBox
        Friend WithEvents CreateRequestGrp_MethodLbl As System.Windows.Forms.Label
        Friend WithEvents CreateRequestGrp_ParametersLbl As System.Windows.Forms.Label
        Friend WithEvents CreateRequestGrp_POSTDataLbl As System.Windows.Forms.Label
        Friend WithEvents CreateRequestGrp_ParameterValue5Fld As System.Windows.Forms.TextBox
        Friend WithEvents CreateRequestGrp_ParameterName5Fld As System.Windows.Forms.ComboBox
        Friend WithEvents CreateRequestGrp_ParameterValue4Fld As System.Windows.Forms.TextBox
        Friend WithEvents CreateRequestGrp_ParameterName4Fld As System.Windows.Forms.ComboBox
        Friend WithEvents CreateRequestGrp_ParameterValue3Fld As System.Windows.Forms.TextBox
        Friend WithEvents CreateRequestGrp_ParameterName3Fld As System.Windows.Forms.ComboBox
        Friend WithEvents CreateRequestGrp_ParameterValue2Fld As System.Windows.Forms.TextBox
        Friend WithEvents CreateRequestGrp_ParameterName2Fld As System.Windows.Forms.ComboBox
        Friend WithEvents CreateRequestGrp_ParameterValue1Fld As System.Windows.Forms.TextBox
        Friend WithEvents CreateRequestGrp_ParameterName1Fld As System.Windows.Forms.ComboBox
        Friend WithEvents CreateRequestGrp_POSTDataFld As System.Windows.Forms.TextBox
        Friend WithEvents CreateRequestGrp_SendRequestBtn As System.Windows.Forms.Button
        Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
        Friend WithEvents ImagesIlt As System.Windows.Forms.ImageList
        Friend WithEvents RequestHistoryGrp_RequestsLvw As System.Windows.Forms.ListView
        Friend WithEvents RequestHistoryGrp_RequestsLvw_ImageClm As System.Windows.Forms.ColumnHeader
        Friend WithEvents RequestHistoryGrp_RequestsLvw_MethodClm As System.Windows.Forms.ColumnHeader
        Friend WithEvents RequestHistoryGrp_RequestsLvw_UrlClm As System.Windows.Forms.ColumnHeader
        Friend WithEvents RequestHistoryGrp_RequestsLvw_DurationClm As System.Windows.Forms.ColumnHeader
        Friend WithEvents RequestHistoryGrp_UrlLbl As System.Windows.Forms.Label
        Friend WithEvents RequestHistoryGrp_UrlFld As System.Windows.Forms.TextBox
        Friend WithEvents RequestHistoryGrp_ResultFld As System.Windows.Forms.TextBox
        Friend WithEvents RequestHistoryGrp_ResultLbl As System.Windows.Forms.Label
        Friend WithEvents RequestHistoryGrp_POSTDataFld As System.Windows.Forms.TextBox
        Friend WithEvents RequestHistoryGrp_POSTDataLbl As System.Windows.Forms.Label
        Friend WithEvents CreateRequestGrp_DescriptionLbl As System.Windows.Forms.Label
    End Class
End Namespace
