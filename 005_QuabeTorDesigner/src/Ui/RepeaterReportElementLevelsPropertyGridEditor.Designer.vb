Imports QuabeTor.Interop

Namespace Ui
Partial Class RepeaterReportElementLevelsPropertyGridEditor
    Inherits PropertyGridEditor

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer


    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LevelsLst = New QuabeTor.Designer.Ui.List()
        Me.BottomBorderPnl = New System.Windows.Forms.Panel()
        Me.CreateLevelBtn = New System.Windows.Forms.Button()
        Me.EditLevelBtn = New System.Windows.Forms.Button()
        Me.DeleteLevelBtn = New System.Windows.Forms.Button()
        Me.LeftBorderPnl = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
        '
        'LevelsLst
        '
        Me.LevelsLst.AutoScroll = True
        Me.LevelsLst.BackColor = System.Drawing.Color.White
        Me.LevelsLst.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LevelsLst.Location = New System.Drawing.Point(106, 0)
        Me.LevelsLst.Name = "LevelsLst"
        Me.LevelsLst.Size = New System.Drawing.Size(293, 150)
        Me.LevelsLst.TabIndex = 0
        '
        'BottomBorderPnl
        '
        Me.BottomBorderPnl.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.BottomBorderPnl.Location = New System.Drawing.Point(0, 228)
        Me.BottomBorderPnl.Name = "BottomBorderPnl"
        Me.BottomBorderPnl.Size = New System.Drawing.Size(502, 10)
        Me.BottomBorderPnl.TabIndex = 1
        '
        'CreateLevelBtn
        '
        Me.CreateLevelBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
        Me.CreateLevelBtn.FlatAppearance.BorderSize = 0
        Me.CreateLevelBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CreateLevelBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_New_016
        Me.CreateLevelBtn.Location = New System.Drawing.Point(405, 3)
        Me.CreateLevelBtn.Name = "CreateLevelBtn"
        Me.CreateLevelBtn.Size = New System.Drawing.Size(24, 24)
        Me.CreateLevelBtn.TabIndex = 1
        Me.CreateLevelBtn.UseVisualStyleBackColor = True
        '
        'EditLevelBtn
        '
        Me.EditLevelBtn.Enabled = False
        Me.EditLevelBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
        Me.EditLevelBtn.FlatAppearance.BorderSize = 0
        Me.EditLevelBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.EditLevelBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Edit_016
        Me.EditLevelBtn.Location = New System.Drawing.Point(406, 30)
        Me.EditLevelBtn.Name = "EditLevelBtn"
        Me.EditLevelBtn.Size = New System.Drawing.Size(24, 24)
        Me.EditLevelBtn.TabIndex = 2
        Me.EditLevelBtn.UseVisualStyleBackColor = True
        '
        'DeleteLevelBtn
        '
        Me.DeleteLevelBtn.Enabled = False
        Me.DeleteLevelBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
        Me.DeleteLevelBtn.FlatAppearance.BorderSize = 0
        Me.DeleteLevelBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.DeleteLevelBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Delete_016
        Me.DeleteLevelBtn.Location = New System.Drawing.Point(405, 60)
        Me.DeleteLevelBtn.Name = "DeleteLevelBtn"
        Me.DeleteLevelBtn.Size = New System.Drawing.Size(24, 24)
        Me.DeleteLevelBtn.TabIndex = 3
        Me.DeleteLevelBtn.UseVisualStyleBackColor = True
        '
        'LeftBorderPnl
        '
        Me.LeftBorderPnl.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.LeftBorderPnl.Location = New System.Drawing.Point(24, 90)
        Me.LeftBorderPnl.Name = "LeftBorderPnl"
        Me.LeftBorderPnl.Size = New System.Drawing.Size(34, 100)
        Me.LeftBorderPnl.TabIndex = 9
        '
        'RepeaterReportElementLevelsPropertyGridEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.LeftBorderPnl)
        Me.Controls.Add(Me.DeleteLevelBtn)
        Me.Controls.Add(Me.CreateLevelBtn)
        Me.Controls.Add(Me.EditLevelBtn)
        Me.Controls.Add(Me.BottomBorderPnl)
        Me.Controls.Add(Me.LevelsLst)
        Me.Name = "RepeaterReportElementLevelsPropertyGridEditor"
        Me.Size = New System.Drawing.Size(502, 241)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents LevelsLst As List
    Friend WithEvents BottomBorderPnl As System.Windows.Forms.Panel
    Friend WithEvents CreateLevelBtn As System.Windows.Forms.Button
    Friend WithEvents EditLevelBtn As System.Windows.Forms.Button
    Friend WithEvents DeleteLevelBtn As System.Windows.Forms.Button
    Friend WithEvents LeftBorderPnl As System.Windows.Forms.Panel

End Class
End Namespace
