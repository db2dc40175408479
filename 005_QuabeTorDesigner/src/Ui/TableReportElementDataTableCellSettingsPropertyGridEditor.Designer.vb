Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TableReportElementDataTableCellSettingsPropertyGridEditor
    Inherits QuabeTor.Designer.Ui.PropertyGridEditor

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SettingsLst = New QuabeTor.Designer.Ui.List()
        Me.BottomBorderPnl = New System.Windows.Forms.Panel()
        Me.CreateSettingsBtn = New System.Windows.Forms.Button()
        Me.EditSettingsBtn = New System.Windows.Forms.Button()
        Me.DeleteSettingsBtn = New System.Windows.Forms.Button()
        Me.MoveSettingsCompletelyUpBtn = New System.Windows.Forms.Button()
        Me.MoveSettingsUpBtn = New System.Windows.Forms.Button()
        Me.MoveSettingsDownBtn = New System.Windows.Forms.Button()
        Me.MoveSettingsCompletelyDownBtn = New System.Windows.Forms.Button()
        Me.LeftBorderPnl = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
        '
        'SettingsLst
        '
        Me.SettingsLst.AutoScroll = True
        Me.SettingsLst.BackColor = System.Drawing.Color.White
        Me.SettingsLst.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SettingsLst.Location = New System.Drawing.Point(106, 0)
        Me.SettingsLst.Name = "SettingsLst"
        Me.SettingsLst.Size = New System.Drawing.Size(293, 150)
        Me.SettingsLst.TabIndex = 0
        '
        'BottomBorderPnl
        '
        Me.BottomBorderPnl.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.BottomBorderPnl.Location = New System.Drawing.Point(0, 228)
        Me.BottomBorderPnl.Name = "BottomBorderPnl"
        Me.BottomBorderPnl.Size = New System.Drawing.Size(502, 10)
        Me.BottomBorderPnl.TabIndex = 1
        '
        'CreateSettingsBtn
        '
        Me.CreateSettingsBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
        Me.CreateSettingsBtn.FlatAppearance.BorderSize = 0
        Me.CreateSettingsBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CreateSettingsBtn.Image = My.Resources.Image_New_016
        Me.CreateSettingsBtn.Location = New System.Drawing.Point(405, 3)
        Me.CreateSettingsBtn.Name = "CreateSettingsBtn"
        Me.CreateSettingsBtn.Size = New System.Drawing.Size(24, 24)
        Me.CreateSettingsBtn.TabIndex = 1
        Me.CreateSettingsBtn.UseVisualStyleBackColor = True
        '
        'EditSettingsBtn
        '
        Me.EditSettingsBtn.Enabled = False
        Me.EditSettingsBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
        Me.EditSettingsBtn.FlatAppearance.BorderSize = 0
        Me.EditSettingsBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.EditSettingsBtn.Image = My.Resources.Image_Edit_016
        Me.EditSettingsBtn.Location = New System.Drawing.Point(406, 30)
        Me.EditSettingsBtn.Name = "EditSettingsBtn"
        Me.EditSettingsBtn.Size = New System.Drawing.Size(24, 24)
        Me.EditSettingsBtn.TabIndex = 2
        Me.EditSettingsBtn.UseVisualStyleBackColor = True
        '
        'DeleteSettingsBtn
        '
        Me.DeleteSettingsBtn.Enabled = False
        Me.DeleteSettingsBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
        Me.DeleteSettingsBtn.FlatAppearance.BorderSize = 0
        Me.DeleteSettingsBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.DeleteSettingsBtn.Image = My.Resources.Image_Delete_016
        Me.DeleteSettingsBtn.Location = New System.Drawing.Point(405, 60)
        Me.DeleteSettingsBtn.Name = "DeleteSettingsBtn"
        Me.DeleteSettingsBtn.Size = New System.Drawing.Size(24, 24)
        Me.DeleteSettingsBtn.TabIndex = 3
        Me.DeleteSettingsBtn.UseVisualStyleBackColor = True
        '
        'MoveSettingsCompletelyUpBtn
        '
        Me.MoveSettingsCompletelyUpBtn.Enabled = False
        Me.MoveSettingsCompletelyUpBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
        Me.MoveSettingsCompletelyUpBtn.FlatAppearance.BorderSize = 0
        Me.MoveSettingsCompletelyUpBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.MoveSettingsCompletelyUpBtn.Image = My.Resources.Image_CompletelyUp_016
        Me.MoveSettingsCompletelyUpBtn.Location = New System.Drawing.Point(406, 90)
        Me.MoveSettingsCompletelyUpBtn.Name = "MoveSettingsCompletelyUpBtn"
        Me.MoveSettingsCompletelyUpBtn.Size = New System.Drawing.Size(24, 24)
        Me.MoveSettingsCompletelyUpBtn.TabIndex = 4
        Me.MoveSettingsCompletelyUpBtn.UseVisualStyleBackColor = True
        '
        'MoveSettingsUpBtn
        '
        Me.MoveSettingsUpBtn.Enabled = False
        Me.MoveSettingsUpBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
        Me.MoveSettingsUpBtn.FlatAppearance.BorderSize = 0
        Me.MoveSettingsUpBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.MoveSettingsUpBtn.Image = My.Resources.Image_Up_016
        Me.MoveSettingsUpBtn.Location = New System.Drawing.Point(405, 120)
        Me.MoveSettingsUpBtn.Name = "MoveSettingsUpBtn"
        Me.MoveSettingsUpBtn.Size = New System.Drawing.Size(24, 24)
        Me.MoveSettingsUpBtn.TabIndex = 5
        Me.MoveSettingsUpBtn.UseVisualStyleBackColor = True
        '
        'MoveSettingsDownBtn
        '
        Me.MoveSettingsDownBtn.Enabled = False
        Me.MoveSettingsDownBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
        Me.MoveSettingsDownBtn.FlatAppearance.BorderSize = 0
        Me.MoveSettingsDownBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.MoveSettingsDownBtn.Image = My.Resources.Image_Down_016
        Me.MoveSettingsDownBtn.Location = New System.Drawing.Point(405, 150)
        Me.MoveSettingsDownBtn.Name = "MoveSettingsDownBtn"
        Me.MoveSettingsDownBtn.Size = New System.Drawing.Size(24, 24)
        Me.MoveSettingsDownBtn.TabIndex = 6
        Me.MoveSettingsDownBtn.UseVisualStyleBackColor = True
        '
        'MoveSettingsCompletelyDownBtn
        '
        Me.MoveSettingsCompletelyDownBtn.Enabled = False
        Me.MoveSettingsCompletelyDownBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
        Me.MoveSettingsCompletelyDownBtn.FlatAppearance.BorderSize = 0
        Me.MoveSettingsCompletelyDownBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.MoveSettingsCompletelyDownBtn.Image = My.Resources.Image_CompletelyDown_016
        Me.MoveSettingsCompletelyDownBtn.Location = New System.Drawing.Point(405, 180)
        Me.MoveSettingsCompletelyDownBtn.Name = "MoveSettingsCompletelyDownBtn"
        Me.MoveSettingsCompletelyDownBtn.Size = New System.Drawing.Size(24, 24)
        Me.MoveSettingsCompletelyDownBtn.TabIndex = 7
        Me.MoveSettingsCompletelyDownBtn.UseVisualStyleBackColor = True
        '
        'LeftBorderPnl
        '
        Me.LeftBorderPnl.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.LeftBorderPnl.Location = New System.Drawing.Point(24, 90)
        Me.LeftBorderPnl.Name = "LeftBorderPnl"
        Me.LeftBorderPnl.Size = New System.Drawing.Size(34, 100)
        Me.LeftBorderPnl.TabIndex = 9
        '
        'TableReportElementDataTableCellSettingsPropertyGridEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.LeftBorderPnl)
        Me.Controls.Add(Me.MoveSettingsCompletelyDownBtn)
        Me.Controls.Add(Me.MoveSettingsDownBtn)
        Me.Controls.Add(Me.MoveSettingsUpBtn)
        Me.Controls.Add(Me.MoveSettingsCompletelyUpBtn)
        Me.Controls.Add(Me.DeleteSettingsBtn)
        Me.Controls.Add(Me.CreateSettingsBtn)
        Me.Controls.Add(Me.EditSettingsBtn)
        Me.Controls.Add(Me.BottomBorderPnl)
        Me.Controls.Add(Me.SettingsLst)
        Me.Name = "TableReportElementDataTableCellSettingsPropertyGridEditor"
        Me.Size = New System.Drawing.Size(502, 241)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents SettingsLst As Designer.Ui.List
    Friend WithEvents BottomBorderPnl As Panel
    Friend WithEvents CreateSettingsBtn As Button
    Friend WithEvents EditSettingsBtn As Button
    Friend WithEvents DeleteSettingsBtn As Button
    Friend WithEvents MoveSettingsCompletelyUpBtn As Button
    Friend WithEvents MoveSettingsUpBtn As Button
    Friend WithEvents MoveSettingsDownBtn As Button
    Friend WithEvents MoveSettingsCompletelyDownBtn As Button
    Friend WithEvents LeftBorderPnl As Panel
End Class
End Namespace
