Imports QuabeTor.Interop

Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExpressionsPropertyGridEditor
    Inherits PropertyGridEditor

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Me.ExpressionsLst = New List()
        Me.BottomBorderPnl = New System.Windows.Forms.Panel()
        Me.CreateExpressionBtn = New System.Windows.Forms.Button()
        Me.EditExpressionBtn = New System.Windows.Forms.Button()
        Me.DeleteExpressionBtn = New System.Windows.Forms.Button()
        Me.MoveExpressionCompletelyUpBtn = New System.Windows.Forms.Button()
        Me.MoveExpressionUpBtn = New System.Windows.Forms.Button()
        Me.MoveExpressionDownBtn = New System.Windows.Forms.Button()
        Me.MoveExpressionCompletelyDownBtn = New System.Windows.Forms.Button()
        Me.LeftBorderPnl = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
        '
        'ExpressionsLst
        '
        Me.ExpressionsLst.AutoScroll = True
        Me.ExpressionsLst.BackColor = System.Drawing.Color.White
        Me.ExpressionsLst.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ExpressionsLst.Location = New System.Drawing.Point(106, 0)
        Me.ExpressionsLst.Name = "ExpressionsLst"
        Me.ExpressionsLst.Size = New System.Drawing.Size(293, 150)
        Me.ExpressionsLst.TabIndex = 0
        '
        'BottomBorderPnl
        '
        Me.BottomBorderPnl.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.BottomBorderPnl.Location = New System.Drawing.Point(0, 228)
        Me.BottomBorderPnl.Name = "BottomBorderPnl"
        Me.BottomBorderPnl.Size = New System.Drawing.Size(502, 10)
        Me.BottomBorderPnl.TabIndex = 1
        '
        'CreateExpressionBtn
        '
        Me.CreateExpressionBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
        Me.CreateExpressionBtn.FlatAppearance.BorderSize = 0
        Me.CreateExpressionBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CreateExpressionBtn.Image = My.Resources.Resources.Image_New_016
        Me.CreateExpressionBtn.Location = New System.Drawing.Point(405, 3)
        Me.CreateExpressionBtn.Name = "CreateExpressionBtn"
        Me.CreateExpressionBtn.Size = New System.Drawing.Size(24, 24)
        Me.CreateExpressionBtn.TabIndex = 1
        Me.CreateExpressionBtn.UseVisualStyleBackColor = True
        '
        'EditExpressionBtn
        '
        Me.EditExpressionBtn.Enabled = False
        Me.EditExpressionBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
        Me.EditExpressionBtn.FlatAppearance.BorderSize = 0
        Me.EditExpressionBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.EditExpressionBtn.Image = My.Resources.Resources.Image_Edit_016
        Me.EditExpressionBtn.Location = New System.Drawing.Point(406, 30)
        Me.EditExpressionBtn.Name = "EditExpressionBtn"
        Me.EditExpressionBtn.Size = New System.Drawing.Size(24, 24)
        Me.EditExpressionBtn.TabIndex = 2
        Me.EditExpressionBtn.UseVisualStyleBackColor = True
        '
        'DeleteExpressionBtn
        '
        Me.DeleteExpressionBtn.Enabled = False
        Me.DeleteExpressionBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
        Me.DeleteExpressionBtn.FlatAppearance.BorderSize = 0
        Me.DeleteExpressionBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.DeleteExpressionBtn.Image = My.Resources.Resources.Image_Delete_016
        Me.DeleteExpressionBtn.Location = New System.Drawing.Point(405, 60)
        Me.DeleteExpressionBtn.Name = "DeleteExpressionBtn"
        Me.DeleteExpressionBtn.Size = New System.Drawing.Size(24, 24)
        Me.DeleteExpressionBtn.TabIndex = 3
        Me.DeleteExpressionBtn.UseVisualStyleBackColor = True
        '
        'MoveExpressionCompletelyUpBtn
        '
        Me.MoveExpressionCompletelyUpBtn.Enabled = False
        Me.MoveExpressionCompletelyUpBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
        Me.MoveExpressionCompletelyUpBtn.FlatAppearance.BorderSize = 0
        Me.MoveExpressionCompletelyUpBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.MoveExpressionCompletelyUpBtn.Image = My.Resources.Resources.Image_CompletelyUp_016
        Me.MoveExpressionCompletelyUpBtn.Location = New System.Drawing.Point(406, 90)
        Me.MoveExpressionCompletelyUpBtn.Name = "MoveExpressionCompletelyUpBtn"
        Me.MoveExpressionCompletelyUpBtn.Size = New System.Drawing.Size(24, 24)
        Me.MoveExpressionCompletelyUpBtn.TabIndex = 4
        Me.MoveExpressionCompletelyUpBtn.UseVisualStyleBackColor = True
        '
        'MoveExpressionUpBtn
        '
        Me.MoveExpressionUpBtn.Enabled = False
        Me.MoveExpressionUpBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
        Me.MoveExpressionUpBtn.FlatAppearance.BorderSize = 0
        Me.MoveExpressionUpBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.MoveExpressionUpBtn.Image = My.Resources.Resources.Image_Up_016
        Me.MoveExpressionUpBtn.Location = New System.Drawing.Point(405, 120)
        Me.MoveExpressionUpBtn.Name = "MoveExpressionUpBtn"
        Me.MoveExpressionUpBtn.Size = New System.Drawing.Size(24, 24)
        Me.MoveExpressionUpBtn.TabIndex = 5
        Me.MoveExpressionUpBtn.UseVisualStyleBackColor = True
        '
        'MoveExpressionDownBtn
        '
        Me.MoveExpressionDownBtn.Enabled = False
        Me.MoveExpressionDownBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
        Me.MoveExpressionDownBtn.FlatAppearance.BorderSize = 0
        Me.MoveExpressionDownBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.MoveExpressionDownBtn.Image = My.Resources.Resources.Image_Down_016
        Me.MoveExpressionDownBtn.Location = New System.Drawing.Point(405, 150)
        Me.MoveExpressionDownBtn.Name = "MoveExpressionDownBtn"
        Me.MoveExpressionDownBtn.Size = New System.Drawing.Size(24, 24)
        Me.MoveExpressionDownBtn.TabIndex = 6
        Me.MoveExpressionDownBtn.UseVisualStyleBackColor = True
        '
        'MoveExpressionCompletelyDownBtn
        '
        Me.MoveExpressionCompletelyDownBtn.Enabled = False
        Me.MoveExpressionCompletelyDownBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
        Me.MoveExpressionCompletelyDownBtn.FlatAppearance.BorderSize = 0
        Me.MoveExpressionCompletelyDownBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.MoveExpressionCompletelyDownBtn.Image = My.Resources.Resources.Image_CompletelyDown_016
        Me.MoveExpressionCompletelyDownBtn.Location = New System.Drawing.Point(405, 180)
        Me.MoveExpressionCompletelyDownBtn.Name = "MoveExpressionCompletelyDownBtn"
        Me.MoveExpressionCompletelyDownBtn.Size = New System.Drawing.Size(24, 24)
        Me.MoveExpressionCompletelyDownBtn.TabIndex = 7
        Me.MoveExpressionCompletelyDownBtn.UseVisualStyleBackColor = True
        '
        'LeftBorderPnl
        '
        Me.LeftBorderPnl.BackColor = System.Drawing.Color.FromArgb(CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.LeftBorderPnl.Location = New System.Drawing.Point(24, 90)
        Me.LeftBorderPnl.Name = "LeftBorderPnl"
        Me.LeftBorderPnl.Size = New System.Drawing.Size(34, 100)
        Me.LeftBorderPnl.TabIndex = 9
        '
        'ExpressionsPropertyGridEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.LeftBorderPnl)
        Me.Controls.Add(Me.MoveExpressionCompletelyDownBtn)
        Me.Controls.Add(Me.MoveExpressionDownBtn)
        Me.Controls.Add(Me.MoveExpressionUpBtn)
        Me.Controls.Add(Me.MoveExpressionCompletelyUpBtn)
        Me.Controls.Add(Me.DeleteExpressionBtn)
        Me.Controls.Add(Me.CreateExpressionBtn)
        Me.Controls.Add(Me.EditExpressionBtn)
        Me.Controls.Add(Me.BottomBorderPnl)
        Me.Controls.Add(Me.ExpressionsLst)
        Me.Name = "ExpressionsPropertyGridEditor"
        Me.Size = New System.Drawing.Size(502, 241)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ExpressionsLst As List
    Friend WithEvents BottomBorderPnl As System.Windows.Forms.Panel
    Friend WithEvents CreateExpressionBtn As System.Windows.Forms.Button
    Friend WithEvents EditExpressionBtn As System.Windows.Forms.Button
    Friend WithEvents DeleteExpressionBtn As System.Windows.Forms.Button
    Friend WithEvents MoveExpressionCompletelyUpBtn As System.Windows.Forms.Button
    Friend WithEvents MoveExpressionUpBtn As System.Windows.Forms.Button
    Friend WithEvents MoveExpressionDownBtn As System.Windows.Forms.Button
    Friend WithEvents MoveExpressionCompletelyDownBtn As System.Windows.Forms.Button
    Friend WithEvents LeftBorderPnl As System.Windows.Forms.Panel
End Class
End Namespace
