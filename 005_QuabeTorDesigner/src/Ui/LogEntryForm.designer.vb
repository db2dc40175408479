Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LogEntryForm
    Inherits QuabeTor.Designer.Ui.BaseForm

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LogEntryForm))
        Me.CloseBtn = New System.Windows.Forms.Button()
        Me.ContentFld = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'CloseBtn
        '
        Me.CloseBtn.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.CloseBtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.CloseBtn.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Okay_016
        Me.CloseBtn.Location = New System.Drawing.Point(730, 382)
        Me.CloseBtn.Name = "CloseBtn"
        Me.CloseBtn.Size = New System.Drawing.Size(28, 26)
        Me.CloseBtn.TabIndex = 1002
        Me.CloseBtn.UseVisualStyleBackColor = True
        '
        'ContentFld
        '
        Me.ContentFld.Location = New System.Drawing.Point(31, 27)
        Me.ContentFld.Multiline = True
        Me.ContentFld.Name = "ContentFld"
        Me.ContentFld.ReadOnly = True
        Me.ContentFld.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.ContentFld.Size = New System.Drawing.Size(611, 215)
        Me.ContentFld.TabIndex = 1003
        '
        'LogEntryForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.ContentFld)
        Me.Controls.Add(Me.CloseBtn)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LogEntryForm"
        Me.Text = "LogEntryForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CloseBtn As System.Windows.Forms.Button
    Friend WithEvents ContentFld As System.Windows.Forms.TextBox
End Class
End Namespace
