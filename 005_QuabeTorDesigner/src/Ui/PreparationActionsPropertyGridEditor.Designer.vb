Namespace Ui
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class PreparationActionsPropertyGridEditor
        Inherits PropertyGridEditor

        'UserControl overrides dispose to clean up the component list.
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
            Me.components = New System.ComponentModel.Container()
            Me.ActionsLst = New QuabeTor.Designer.Ui.List()
            Me.BottomBorderPnl = New System.Windows.Forms.Panel()
            Me.CreateActionBtn = New System.Windows.Forms.Button()
            Me.EditActionBtn = New System.Windows.Forms.Button()
            Me.DeleteActionBtn = New System.Windows.Forms.Button()
            Me.MoveActionCompletelyUpBtn = New System.Windows.Forms.Button()
            Me.MoveActionUpBtn = New System.Windows.Forms.Button()
            Me.MoveActionDownBtn = New System.Windows.Forms.Button()
            Me.MoveActionCompletelyDownBtn = New System.Windows.Forms.Button()
            Me.ContextMnu = New QuabeTor.Designer.Ui.ContextMenu(Me.components)
            Me.ContextMnu_ActivateDatasourceBookmarkItm = New System.Windows.Forms.ToolStripMenuItem()
            Me.ContextMnu_FilterDatasourceFieldItm = New System.Windows.Forms.ToolStripMenuItem()
            Me.ContextMnu_RemoveDatasourceFieldFilterItm = New System.Windows.Forms.ToolStripMenuItem()
            Me.ContextMnu_RemoveAllDatasourceFieldFiltersItm = New System.Windows.Forms.ToolStripMenuItem()
            Me.ContextMnu_SetDatasourceVariableItm = New System.Windows.Forms.ToolStripMenuItem()
            Me.ContextMnu_Separator0Itm = New System.Windows.Forms.ToolStripSeparator()
            Me.ContextMnu_ReloadDatasourceItm = New System.Windows.Forms.ToolStripMenuItem()
            Me.ContextMnu_ClickDatasourceButtonItm = New System.Windows.Forms.ToolStripMenuItem()
            Me.ContextMnu_SortDatasourceObjectItm = New System.Windows.Forms.ToolStripMenuItem()
            Me.ContextMnu_InitializeDatasourceObjectItm = New System.Windows.Forms.ToolStripMenuItem()
            Me.ContextMnu_RemoveDatasourceFieldFilterRestrictionsItm = New System.Windows.Forms.ToolStripMenuItem()
            Me.ContextMnu_Separator1Itm = New System.Windows.Forms.ToolStripSeparator()
            Me.ContextMnu_ActivateDatasourceThemeItm = New System.Windows.Forms.ToolStripMenuItem()
            Me.ContextMnu_Separator2Itm = New System.Windows.Forms.ToolStripSeparator()
            Me.ContextMnu_ExecuteCodeItm = New System.Windows.Forms.ToolStripMenuItem()
            Me.ContextMnu_SetLocalVariableItm = New System.Windows.Forms.ToolStripMenuItem()
            Me.ContextMnu_ActivateCultureItm = New System.Windows.Forms.ToolStripMenuItem()
            Me.ContextMnu_Separator3Itm = New System.Windows.Forms.ToolStripSeparator()
            Me.ContextMnu_GroupItm = New System.Windows.Forms.ToolStripMenuItem()
            Me.LeftBorderPnl = New System.Windows.Forms.Panel()
            Me.ContextMnu_FilterDynamicDatasourceFieldsItm = New System.Windows.Forms.ToolStripMenuItem()
            Me.ContextMnu.SuspendLayout()
            Me.SuspendLayout()
            '
            'ActionsLst
            '
            Me.ActionsLst.AutoScroll = True
            Me.ActionsLst.BackColor = System.Drawing.Color.White
            Me.ActionsLst.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.ActionsLst.Location = New System.Drawing.Point(95, 0)
            Me.ActionsLst.Name = "ActionsLst"
            Me.ActionsLst.Size = New System.Drawing.Size(304, 150)
            Me.ActionsLst.TabIndex = 0
            '
            'BottomBorderPnl
            '
            Me.BottomBorderPnl.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
            Me.BottomBorderPnl.Location = New System.Drawing.Point(0, 228)
            Me.BottomBorderPnl.Name = "BottomBorderPnl"
            Me.BottomBorderPnl.Size = New System.Drawing.Size(502, 10)
            Me.BottomBorderPnl.TabIndex = 1
            '
            'CreateActionBtn
            '
            Me.CreateActionBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
            Me.CreateActionBtn.FlatAppearance.BorderSize = 0
            Me.CreateActionBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.CreateActionBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_NewDropDown_016
            Me.CreateActionBtn.Location = New System.Drawing.Point(405, 3)
            Me.CreateActionBtn.Name = "CreateActionBtn"
            Me.CreateActionBtn.Size = New System.Drawing.Size(24, 24)
            Me.CreateActionBtn.TabIndex = 1
            Me.CreateActionBtn.UseVisualStyleBackColor = True
            '
            'EditActionBtn
            '
            Me.EditActionBtn.Enabled = False
            Me.EditActionBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
            Me.EditActionBtn.FlatAppearance.BorderSize = 0
            Me.EditActionBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.EditActionBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Edit_016
            Me.EditActionBtn.Location = New System.Drawing.Point(406, 30)
            Me.EditActionBtn.Name = "EditActionBtn"
            Me.EditActionBtn.Size = New System.Drawing.Size(24, 24)
            Me.EditActionBtn.TabIndex = 2
            Me.EditActionBtn.UseVisualStyleBackColor = True
            '
            'DeleteActionBtn
            '
            Me.DeleteActionBtn.Enabled = False
            Me.DeleteActionBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
            Me.DeleteActionBtn.FlatAppearance.BorderSize = 0
            Me.DeleteActionBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.DeleteActionBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Delete_016
            Me.DeleteActionBtn.Location = New System.Drawing.Point(405, 60)
            Me.DeleteActionBtn.Name = "DeleteActionBtn"
            Me.DeleteActionBtn.Size = New System.Drawing.Size(24, 24)
            Me.DeleteActionBtn.TabIndex = 3
            Me.DeleteActionBtn.UseVisualStyleBackColor = True
            '
            'MoveActionCompletelyUpBtn
            '
            Me.MoveActionCompletelyUpBtn.Enabled = False
            Me.MoveActionCompletelyUpBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
            Me.MoveActionCompletelyUpBtn.FlatAppearance.BorderSize = 0
            Me.MoveActionCompletelyUpBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.MoveActionCompletelyUpBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_CompletelyUp_016
            Me.MoveActionCompletelyUpBtn.Location = New System.Drawing.Point(406, 90)
            Me.MoveActionCompletelyUpBtn.Name = "MoveActionCompletelyUpBtn"
            Me.MoveActionCompletelyUpBtn.Size = New System.Drawing.Size(24, 24)
            Me.MoveActionCompletelyUpBtn.TabIndex = 4
            Me.MoveActionCompletelyUpBtn.UseVisualStyleBackColor = True
            '
            'MoveActionUpBtn
            '
            Me.MoveActionUpBtn.Enabled = False
            Me.MoveActionUpBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
            Me.MoveActionUpBtn.FlatAppearance.BorderSize = 0
            Me.MoveActionUpBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.MoveActionUpBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Up_016
            Me.MoveActionUpBtn.Location = New System.Drawing.Point(405, 120)
            Me.MoveActionUpBtn.Name = "MoveActionUpBtn"
            Me.MoveActionUpBtn.Size = New System.Drawing.Size(24, 24)
            Me.MoveActionUpBtn.TabIndex = 5
            Me.MoveActionUpBtn.UseVisualStyleBackColor = True
            '
            'MoveActionDownBtn
            '
            Me.MoveActionDownBtn.Enabled = False
            Me.MoveActionDownBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
            Me.MoveActionDownBtn.FlatAppearance.BorderSize = 0
            Me.MoveActionDownBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.MoveActionDownBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Down_016
            Me.MoveActionDownBtn.Location = New System.Drawing.Point(405, 150)
            Me.MoveActionDownBtn.Name = "MoveActionDownBtn"
            Me.MoveActionDownBtn.Size = New System.Drawing.Size(24, 24)
            Me.MoveActionDownBtn.TabIndex = 6
            Me.MoveActionDownBtn.UseVisualStyleBackColor = True
            '
            'MoveActionCompletelyDownBtn
            '
            Me.MoveActionCompletelyDownBtn.Enabled = False
            Me.MoveActionCompletelyDownBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
            Me.MoveActionCompletelyDownBtn.FlatAppearance.BorderSize = 0
            Me.MoveActionCompletelyDownBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.MoveActionCompletelyDownBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_CompletelyDown_016
            Me.MoveActionCompletelyDownBtn.Location = New System.Drawing.Point(405, 180)
            Me.MoveActionCompletelyDownBtn.Name = "MoveActionCompletelyDownBtn"
            Me.MoveActionCompletelyDownBtn.Size = New System.Drawing.Size(24, 24)
            Me.MoveActionCompletelyDownBtn.TabIndex = 7
            Me.MoveActionCompletelyDownBtn.UseVisualStyleBackColor = True
            '
            'ContextMnu
            '
            Me.ContextMnu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ContextMnu_ActivateDatasourceBookmarkItm, Me.ContextMnu_FilterDatasourceFieldItm, Me.ContextMnu_FilterDynamicDatasourceFieldsItm, Me.ContextMnu_RemoveDatasourceFieldFilterItm, Me.ContextMnu_RemoveAllDatasourceFieldFiltersItm, Me.ContextMnu_SetDatasourceVariableItm, Me.ContextMnu_Separator0Itm, Me.ContextMnu_ReloadDatasourceItm, Me.ContextMnu_ClickDatasourceButtonItm, Me.ContextMnu_SortDatasourceObjectItm, Me.ContextMnu_InitializeDatasourceObjectItm, Me.ContextMnu_RemoveDatasourceFieldFilterRestrictionsItm, Me.ContextMnu_Separator1Itm, Me.ContextMnu_ActivateDatasourceThemeItm, Me.ContextMnu_Separator2Itm, Me.ContextMnu_ExecuteCodeItm, Me.ContextMnu_SetLocalVariableItm, Me.ContextMnu_ActivateCultureItm, Me.ContextMnu_Separator3Itm, Me.ContextMnu_GroupItm})
            Me.ContextMnu.Name = "ContextMnu"
            Me.ContextMnu.Size = New System.Drawing.Size(317, 380)
            '
            'ContextMnu_ActivateDatasourceBookmarkItm
            '
            Me.ContextMnu_ActivateDatasourceBookmarkItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Filter_016
            Me.ContextMnu_ActivateDatasourceBookmarkItm.Name = "ContextMnu_ActivateDatasourceBookmarkItm"
            Me.ContextMnu_ActivateDatasourceBookmarkItm.Size = New System.Drawing.Size(316, 22)
            Me.ContextMnu_ActivateDatasourceBookmarkItm.Text = "Activate Datasource Bookmark..."
            '
            'ContextMnu_FilterDatasourceFieldItm
            '
            Me.ContextMnu_FilterDatasourceFieldItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Filter_016
            Me.ContextMnu_FilterDatasourceFieldItm.Name = "ContextMnu_FilterDatasourceFieldItm"
            Me.ContextMnu_FilterDatasourceFieldItm.Size = New System.Drawing.Size(316, 22)
            Me.ContextMnu_FilterDatasourceFieldItm.Text = "Filter Datasource Field..."
            '
            'ContextMnu_RemoveDatasourceFieldFilterItm
            '
            Me.ContextMnu_RemoveDatasourceFieldFilterItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Filter_016
            Me.ContextMnu_RemoveDatasourceFieldFilterItm.Name = "ContextMnu_RemoveDatasourceFieldFilterItm"
            Me.ContextMnu_RemoveDatasourceFieldFilterItm.Size = New System.Drawing.Size(316, 22)
            Me.ContextMnu_RemoveDatasourceFieldFilterItm.Text = "Remove Datasource Field Filter..."
            '
            'ContextMnu_RemoveAllDatasourceFieldFiltersItm
            '
            Me.ContextMnu_RemoveAllDatasourceFieldFiltersItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Filter_016
            Me.ContextMnu_RemoveAllDatasourceFieldFiltersItm.Name = "ContextMnu_RemoveAllDatasourceFieldFiltersItm"
            Me.ContextMnu_RemoveAllDatasourceFieldFiltersItm.Size = New System.Drawing.Size(316, 22)
            Me.ContextMnu_RemoveAllDatasourceFieldFiltersItm.Text = "Remove All Datasource Field Filters..."
            '
            'ContextMnu_SetDatasourceVariableItm
            '
            Me.ContextMnu_SetDatasourceVariableItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Variable_016
            Me.ContextMnu_SetDatasourceVariableItm.Name = "ContextMnu_SetDatasourceVariableItm"
            Me.ContextMnu_SetDatasourceVariableItm.Size = New System.Drawing.Size(316, 22)
            Me.ContextMnu_SetDatasourceVariableItm.Text = "Set Datasource Variable..."
            '
            'ContextMnu_Separator0Itm
            '
            Me.ContextMnu_Separator0Itm.Name = "ContextMnu_Separator0Itm"
            Me.ContextMnu_Separator0Itm.Size = New System.Drawing.Size(313, 6)
            '
            'ContextMnu_ReloadDatasourceItm
            '
            Me.ContextMnu_ReloadDatasourceItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Datasource_016
            Me.ContextMnu_ReloadDatasourceItm.Name = "ContextMnu_ReloadDatasourceItm"
            Me.ContextMnu_ReloadDatasourceItm.Size = New System.Drawing.Size(316, 22)
            Me.ContextMnu_ReloadDatasourceItm.Text = "Reload Datasource..."
            '
            'ContextMnu_ClickDatasourceButtonItm
            '
            Me.ContextMnu_ClickDatasourceButtonItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Datasource_016
            Me.ContextMnu_ClickDatasourceButtonItm.Name = "ContextMnu_ClickDatasourceButtonItm"
            Me.ContextMnu_ClickDatasourceButtonItm.Size = New System.Drawing.Size(316, 22)
            Me.ContextMnu_ClickDatasourceButtonItm.Text = "Click Datasource Button#"
            '
            'ContextMnu_SortDatasourceObjectItm
            '
            Me.ContextMnu_SortDatasourceObjectItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Sort_016
            Me.ContextMnu_SortDatasourceObjectItm.Name = "ContextMnu_SortDatasourceObjectItm"
            Me.ContextMnu_SortDatasourceObjectItm.Size = New System.Drawing.Size(316, 22)
            Me.ContextMnu_SortDatasourceObjectItm.Text = "Sort Datasource Object#"
            '
            'ContextMnu_InitializeDatasourceObjectItm
            '
            Me.ContextMnu_InitializeDatasourceObjectItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Datasource_016
            Me.ContextMnu_InitializeDatasourceObjectItm.Name = "ContextMnu_InitializeDatasourceObjectItm"
            Me.ContextMnu_InitializeDatasourceObjectItm.Size = New System.Drawing.Size(316, 22)
            Me.ContextMnu_InitializeDatasourceObjectItm.Text = "Initialize Datasource Object#"
            '
            'ContextMnu_RemoveDatasourceFieldFilterRestrictionsItm
            '
            Me.ContextMnu_RemoveDatasourceFieldFilterRestrictionsItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Datasource_016
            Me.ContextMnu_RemoveDatasourceFieldFilterRestrictionsItm.Name = "ContextMnu_RemoveDatasourceFieldFilterRestrictionsItm"
            Me.ContextMnu_RemoveDatasourceFieldFilterRestrictionsItm.Size = New System.Drawing.Size(316, 22)
            Me.ContextMnu_RemoveDatasourceFieldFilterRestrictionsItm.Text = "Remove Datasource Field Filter Restrictions...#"
            '
            'ContextMnu_Separator1Itm
            '
            Me.ContextMnu_Separator1Itm.Name = "ContextMnu_Separator1Itm"
            Me.ContextMnu_Separator1Itm.Size = New System.Drawing.Size(313, 6)
            '
            'ContextMnu_ActivateDatasourceThemeItm
            '
            Me.ContextMnu_ActivateDatasourceThemeItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Style_016
            Me.ContextMnu_ActivateDatasourceThemeItm.Name = "ContextMnu_ActivateDatasourceThemeItm"
            Me.ContextMnu_ActivateDatasourceThemeItm.Size = New System.Drawing.Size(316, 22)
            Me.ContextMnu_ActivateDatasourceThemeItm.Text = "Activate Datasource Theme..."
            '
            'ContextMnu_Separator2Itm
            '
            Me.ContextMnu_Separator2Itm.Name = "ContextMnu_Separator2Itm"
            Me.ContextMnu_Separator2Itm.Size = New System.Drawing.Size(313, 6)
            '
            'ContextMnu_ExecuteCodeItm
            '
            Me.ContextMnu_ExecuteCodeItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Code_016
            Me.ContextMnu_ExecuteCodeItm.Name = "ContextMnu_ExecuteCodeItm"
            Me.ContextMnu_ExecuteCodeItm.Size = New System.Drawing.Size(316, 22)
            Me.ContextMnu_ExecuteCodeItm.Text = "Execute Code"
            '
            'ContextMnu_SetLocalVariableItm
            '
            Me.ContextMnu_SetLocalVariableItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Variable_016
            Me.ContextMnu_SetLocalVariableItm.Name = "ContextMnu_SetLocalVariableItm"
            Me.ContextMnu_SetLocalVariableItm.Size = New System.Drawing.Size(316, 22)
            Me.ContextMnu_SetLocalVariableItm.Text = "Set Local Variable"
            '
            'ContextMnu_ActivateCultureItm
            '
            Me.ContextMnu_ActivateCultureItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Culture_016
            Me.ContextMnu_ActivateCultureItm.Name = "ContextMnu_ActivateCultureItm"
            Me.ContextMnu_ActivateCultureItm.Size = New System.Drawing.Size(316, 22)
            Me.ContextMnu_ActivateCultureItm.Text = "Activate Culture"
            '
            'ContextMnu_Separator3Itm
            '
            Me.ContextMnu_Separator3Itm.Name = "ContextMnu_Separator3Itm"
            Me.ContextMnu_Separator3Itm.Size = New System.Drawing.Size(313, 6)
            '
            'ContextMnu_GroupItm
            '
            Me.ContextMnu_GroupItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Group_016
            Me.ContextMnu_GroupItm.Name = "ContextMnu_GroupItm"
            Me.ContextMnu_GroupItm.Size = New System.Drawing.Size(316, 22)
            Me.ContextMnu_GroupItm.Text = "Group..."
            '
            'LeftBorderPnl
            '
            Me.LeftBorderPnl.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
            Me.LeftBorderPnl.Location = New System.Drawing.Point(38, 44)
            Me.LeftBorderPnl.Name = "LeftBorderPnl"
            Me.LeftBorderPnl.Size = New System.Drawing.Size(34, 100)
            Me.LeftBorderPnl.TabIndex = 8
            '
            'ContextMnu_FilterDynamicDatasourceFieldsItm
            '
            Me.ContextMnu_FilterDynamicDatasourceFieldsItm.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Filter_016
            Me.ContextMnu_FilterDynamicDatasourceFieldsItm.Name = "ContextMnu_FilterDynamicDatasourceFieldsItm"
            Me.ContextMnu_FilterDynamicDatasourceFieldsItm.Size = New System.Drawing.Size(316, 22)
            Me.ContextMnu_FilterDynamicDatasourceFieldsItm.Text = "Filter Dynamic Datasource Fields..."
            '
            'PreparationActionsPropertyGridEditor
            '
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
            Me.Controls.Add(Me.LeftBorderPnl)
            Me.Controls.Add(Me.MoveActionCompletelyDownBtn)
            Me.Controls.Add(Me.MoveActionDownBtn)
            Me.Controls.Add(Me.MoveActionUpBtn)
            Me.Controls.Add(Me.MoveActionCompletelyUpBtn)
            Me.Controls.Add(Me.DeleteActionBtn)
            Me.Controls.Add(Me.CreateActionBtn)
            Me.Controls.Add(Me.EditActionBtn)
            Me.Controls.Add(Me.BottomBorderPnl)
            Me.Controls.Add(Me.ActionsLst)
            Me.Name = "PreparationActionsPropertyGridEditor"
            Me.Size = New System.Drawing.Size(502, 241)
            Me.ContextMnu.ResumeLayout(False)
            Me.ResumeLayout(False)

        End Sub
        Friend WithEvents ActionsLst As List
        Friend WithEvents BottomBorderPnl As Panel
        Friend WithEvents CreateActionBtn As Button
        Friend WithEvents EditActionBtn As Button
        Friend WithEvents DeleteActionBtn As Button
        Friend WithEvents MoveActionCompletelyUpBtn As Button
        Friend WithEvents MoveActionUpBtn As Button
        Friend WithEvents MoveActionDownBtn As Button
        Friend WithEvents MoveActionCompletelyDownBtn As Button
        Friend WithEvents ContextMnu As ContextMenu
        Friend WithEvents ContextMnu_ActivateDatasourceBookmarkItm As ToolStripMenuItem
        Friend WithEvents ContextMnu_FilterDatasourceFieldItm As ToolStripMenuItem
        Friend WithEvents ContextMnu_RemoveDatasourceFieldFilterItm As ToolStripMenuItem
        Friend WithEvents ContextMnu_RemoveAllDatasourceFieldFiltersItm As ToolStripMenuItem
        Friend WithEvents ContextMnu_Separator0Itm As ToolStripSeparator
        Friend WithEvents ContextMnu_ReloadDatasourceItm As ToolStripMenuItem
        Friend WithEvents ContextMnu_Separator1Itm As ToolStripSeparator
        Friend WithEvents ContextMnu_ActivateDatasourceThemeItm As ToolStripMenuItem
        Friend WithEvents ContextMnu_Separator2Itm As ToolStripSeparator
        Friend WithEvents ContextMnu_GroupItm As ToolStripMenuItem
        Friend WithEvents LeftBorderPnl As System.Windows.Forms.Panel
        Friend WithEvents ContextMnu_SetDatasourceVariableItm As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents ContextMnu_RemoveDatasourceFieldFilterRestrictionsItm As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents ContextMnu_ClickDatasourceButtonItm As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents ContextMnu_SortDatasourceObjectItm As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents ContextMnu_InitializeDatasourceObjectItm As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents ContextMnu_ExecuteCodeItm As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents ContextMnu_Separator3Itm As System.Windows.Forms.ToolStripSeparator
        Friend WithEvents ContextMnu_SetLocalVariableItm As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents ContextMnu_ActivateCultureItm As System.Windows.Forms.ToolStripMenuItem
        Friend WithEvents ContextMnu_FilterDynamicDatasourceFieldsItm As System.Windows.Forms.ToolStripMenuItem
    End Class
End Namespace
