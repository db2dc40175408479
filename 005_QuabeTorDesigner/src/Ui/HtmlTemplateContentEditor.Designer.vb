Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HtmlTemplateContentEditor
    Inherits ContentEditor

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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(HtmlTemplateContentEditor))
        Me.HtmlEdt = New Zoople.HTMLEditControl()
        Me.CodePnl = New System.Windows.Forms.Panel()
        Me.CodeFld = New System.Windows.Forms.RichTextBox()
        Me.CodePnl.SuspendLayout()
        Me.SuspendLayout()
        '
        'HtmlEdt
        '
        Me.HtmlEdt.AcceptsReturn = True
        Me.HtmlEdt.AllowDragInternal = True
        Me.HtmlEdt.BaseURL = Nothing
        Me.HtmlEdt.CleanMSWordHTMLOnPaste = True
        Me.HtmlEdt.CodeEditor.Enabled = True
        Me.HtmlEdt.CodeEditor.Locked = False
        Me.HtmlEdt.CodeEditor.WordWrap = False
        Me.HtmlEdt.CSSText = Nothing
        Me.HtmlEdt.DocumentHTML = Nothing
        Me.HtmlEdt.EditingDisabled = False
        Me.HtmlEdt.EnableInlineSpelling = False
        Me.HtmlEdt.FontsList = Nothing
        Me.HtmlEdt.HiddenButtons = Nothing
        Me.HtmlEdt.ImageStorageLocation = Nothing
        Me.HtmlEdt.InCodeView = False
        Me.HtmlEdt.LanguageFile = Nothing
        Me.HtmlEdt.LicenceActivationKey = resources.GetString("HtmlEdt.LicenceActivationKey")
        Me.HtmlEdt.LicenceKey = "YOUR-LICENCE-KEY"
        Me.HtmlEdt.LicenceKeyInlineSpelling = Nothing
        Me.HtmlEdt.Location = New System.Drawing.Point(3, 37)
        Me.HtmlEdt.Name = "HtmlEdt"
        Me.HtmlEdt.Size = New System.Drawing.Size(500, 300)
        Me.HtmlEdt.SpellingAutoCorrectionList = CType(resources.GetObject("HtmlEdt.SpellingAutoCorrectionList"), System.Collections.Hashtable)
        Me.HtmlEdt.TabIndex = 16
        Me.HtmlEdt.ToolstripImageScalingSize = New System.Drawing.Size(16, 16)
        Me.HtmlEdt.UseParagraphAsDefault = True
        '
        'CodePnl
        '
        Me.CodePnl.Controls.Add(Me.CodeFld)
        Me.CodePnl.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CodePnl.Location = New System.Drawing.Point(85, 165)
        Me.CodePnl.Name = "CodePnl"
        Me.CodePnl.Padding = New System.Windows.Forms.Padding(1)
        Me.CodePnl.Size = New System.Drawing.Size(200, 100)
        Me.CodePnl.TabIndex = 18
        Me.CodePnl.Visible = False
        '
        'CodeFld
        '
        Me.CodeFld.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.CodeFld.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CodeFld.Location = New System.Drawing.Point(1, 1)
        Me.CodeFld.Name = "CodeFld"
        Me.CodeFld.Size = New System.Drawing.Size(198, 98)
        Me.CodeFld.TabIndex = 18
        Me.CodeFld.Text = ""
        '
        'HtmlTemplateContentEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.CodePnl)
        Me.Controls.Add(Me.HtmlEdt)
        Me.Name = "HtmlTemplateContentEditor"
        Me.Size = New System.Drawing.Size(560, 324)
        Me.Controls.SetChildIndex(Me.HtmlEdt, 0)
        Me.Controls.SetChildIndex(Me.CodePnl, 0)
        Me.CodePnl.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents HtmlEdt As Zoople.HTMLEditControl
    Friend WithEvents CodePnl As Panel
    Friend WithEvents CodeFld As RichTextBox
End Class
End Namespace
