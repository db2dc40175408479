Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DataTableCellStyleEditor
    Inherits Ui.BaseControl

    'UserControl esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MainTab = New System.Windows.Forms.TabControl()
        Me.MainTab_GeneralTpg = New System.Windows.Forms.TabPage()
        Me.MainTab_TextTpg = New System.Windows.Forms.TabPage()
        Me.MainTab_TextTpg_WrapTextFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_TextTpg_FormatFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_TextTpg_FontUnderlinedFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_TextTpg_FontItalicFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_TextTpg_FontBoldFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_TextTpg_VerticalAlignmentFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_TextTpg_HorizontalAlignmentFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_TextTpg_TextColorFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_TextTpg_FontSizeFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_TextTpg_FontNameFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_BackgroundTpg = New System.Windows.Forms.TabPage()
        Me.MainTab_BackgroundTpg_BackgroundColorFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_BackgroundTpg_BackgroundPatternFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_BordersTpg = New System.Windows.Forms.TabPage()
        Me.MainTab_BordersTpg_RightBorderColorFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_BordersTpg_RightBorderWidthFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_BordersTpg_RightBorderLineTypeFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_BordersTpg_LeftBorderColorFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_BordersTpg_LeftBorderWidthFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_BordersTpg_LeftBorderLineTypeFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_BordersTpg_BottomBorderColorFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_BordersTpg_BottomBorderWidthFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_BordersTpg_BottomBorderLineTypeFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_BordersTpg_TopBorderColorFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_BordersTpg_TopBorderWidthFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_BordersTpg_TopBorderLineTypeFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_PaddingTpg = New System.Windows.Forms.TabPage()
        Me.MainTab_PaddingTpg_RightPaddingFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_PaddingTpg_LeftPaddingFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_PaddingTpg_BottomPaddingFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_PaddingTpg_TopPaddingFld = New QuabeTor.Designer.Ui.StylePropertyEditor()
        Me.MainTab_GeneralTpg_NameFld = New QuabeTor.Designer.Ui.TextField()
        Me.MainTab_GeneralTpg_NameLbl = New System.Windows.Forms.Label()
        Me.MainTab.SuspendLayout()
        Me.MainTab_GeneralTpg.SuspendLayout()
        Me.MainTab_TextTpg.SuspendLayout()
        Me.MainTab_BackgroundTpg.SuspendLayout()
        Me.MainTab_BordersTpg.SuspendLayout()
        Me.MainTab_PaddingTpg.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainTab
        '
        Me.MainTab.Controls.Add(Me.MainTab_GeneralTpg)
        Me.MainTab.Controls.Add(Me.MainTab_TextTpg)
        Me.MainTab.Controls.Add(Me.MainTab_BackgroundTpg)
        Me.MainTab.Controls.Add(Me.MainTab_BordersTpg)
        Me.MainTab.Controls.Add(Me.MainTab_PaddingTpg)
        Me.MainTab.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MainTab.Location = New System.Drawing.Point(3, 3)
        Me.MainTab.Name = "MainTab"
        Me.MainTab.SelectedIndex = 0
        Me.MainTab.Size = New System.Drawing.Size(908, 409)
        Me.MainTab.TabIndex = 0
        '
        'MainTab_GeneralTpg
        '
        Me.MainTab_GeneralTpg.Controls.Add(Me.MainTab_GeneralTpg_NameLbl)
        Me.MainTab_GeneralTpg.Controls.Add(Me.MainTab_GeneralTpg_NameFld)
        Me.MainTab_GeneralTpg.Location = New System.Drawing.Point(4, 26)
        Me.MainTab_GeneralTpg.Name = "MainTab_GeneralTpg"
        Me.MainTab_GeneralTpg.Padding = New System.Windows.Forms.Padding(3)
        Me.MainTab_GeneralTpg.Size = New System.Drawing.Size(900, 379)
        Me.MainTab_GeneralTpg.TabIndex = 0
        Me.MainTab_GeneralTpg.Text = "General#"
        Me.MainTab_GeneralTpg.UseVisualStyleBackColor = True
        '
        'MainTab_TextTpg
        '
        Me.MainTab_TextTpg.Controls.Add(Me.MainTab_TextTpg_WrapTextFld)
        Me.MainTab_TextTpg.Controls.Add(Me.MainTab_TextTpg_FormatFld)
        Me.MainTab_TextTpg.Controls.Add(Me.MainTab_TextTpg_FontUnderlinedFld)
        Me.MainTab_TextTpg.Controls.Add(Me.MainTab_TextTpg_FontItalicFld)
        Me.MainTab_TextTpg.Controls.Add(Me.MainTab_TextTpg_FontBoldFld)
        Me.MainTab_TextTpg.Controls.Add(Me.MainTab_TextTpg_VerticalAlignmentFld)
        Me.MainTab_TextTpg.Controls.Add(Me.MainTab_TextTpg_HorizontalAlignmentFld)
        Me.MainTab_TextTpg.Controls.Add(Me.MainTab_TextTpg_TextColorFld)
        Me.MainTab_TextTpg.Controls.Add(Me.MainTab_TextTpg_FontSizeFld)
        Me.MainTab_TextTpg.Controls.Add(Me.MainTab_TextTpg_FontNameFld)
        Me.MainTab_TextTpg.Location = New System.Drawing.Point(4, 26)
        Me.MainTab_TextTpg.Name = "MainTab_TextTpg"
        Me.MainTab_TextTpg.Padding = New System.Windows.Forms.Padding(3)
        Me.MainTab_TextTpg.Size = New System.Drawing.Size(900, 379)
        Me.MainTab_TextTpg.TabIndex = 1
        Me.MainTab_TextTpg.Text = "Text#"
        Me.MainTab_TextTpg.UseVisualStyleBackColor = True
        '
        'MainTab_TextTpg_WrapTextFld
        '
        Me.MainTab_TextTpg_WrapTextFld.Location = New System.Drawing.Point(474, 281)
        Me.MainTab_TextTpg_WrapTextFld.Name = "MainTab_TextTpg_WrapTextFld"
        Me.MainTab_TextTpg_WrapTextFld.Size = New System.Drawing.Size(412, 60)
        Me.MainTab_TextTpg_WrapTextFld.TabIndex = 9
        '
        'MainTab_TextTpg_FormatFld
        '
        Me.MainTab_TextTpg_FormatFld.Location = New System.Drawing.Point(474, 215)
        Me.MainTab_TextTpg_FormatFld.Name = "MainTab_TextTpg_FormatFld"
        Me.MainTab_TextTpg_FormatFld.Size = New System.Drawing.Size(412, 60)
        Me.MainTab_TextTpg_FormatFld.TabIndex = 8
        '
        'MainTab_TextTpg_FontUnderlinedFld
        '
        Me.MainTab_TextTpg_FontUnderlinedFld.Location = New System.Drawing.Point(474, 149)
        Me.MainTab_TextTpg_FontUnderlinedFld.Name = "MainTab_TextTpg_FontUnderlinedFld"
        Me.MainTab_TextTpg_FontUnderlinedFld.Size = New System.Drawing.Size(412, 60)
        Me.MainTab_TextTpg_FontUnderlinedFld.TabIndex = 7
        '
        'MainTab_TextTpg_FontItalicFld
        '
        Me.MainTab_TextTpg_FontItalicFld.Location = New System.Drawing.Point(474, 83)
        Me.MainTab_TextTpg_FontItalicFld.Name = "MainTab_TextTpg_FontItalicFld"
        Me.MainTab_TextTpg_FontItalicFld.Size = New System.Drawing.Size(412, 60)
        Me.MainTab_TextTpg_FontItalicFld.TabIndex = 6
        '
        'MainTab_TextTpg_FontBoldFld
        '
        Me.MainTab_TextTpg_FontBoldFld.Location = New System.Drawing.Point(468, 17)
        Me.MainTab_TextTpg_FontBoldFld.Name = "MainTab_TextTpg_FontBoldFld"
        Me.MainTab_TextTpg_FontBoldFld.Size = New System.Drawing.Size(412, 60)
        Me.MainTab_TextTpg_FontBoldFld.TabIndex = 5
        '
        'MainTab_TextTpg_VerticalAlignmentFld
        '
        Me.MainTab_TextTpg_VerticalAlignmentFld.Location = New System.Drawing.Point(20, 301)
        Me.MainTab_TextTpg_VerticalAlignmentFld.Name = "MainTab_TextTpg_VerticalAlignmentFld"
        Me.MainTab_TextTpg_VerticalAlignmentFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_TextTpg_VerticalAlignmentFld.TabIndex = 4
        '
        'MainTab_TextTpg_HorizontalAlignmentFld
        '
        Me.MainTab_TextTpg_HorizontalAlignmentFld.Location = New System.Drawing.Point(20, 230)
        Me.MainTab_TextTpg_HorizontalAlignmentFld.Name = "MainTab_TextTpg_HorizontalAlignmentFld"
        Me.MainTab_TextTpg_HorizontalAlignmentFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_TextTpg_HorizontalAlignmentFld.TabIndex = 3
        '
        'MainTab_TextTpg_TextColorFld
        '
        Me.MainTab_TextTpg_TextColorFld.Location = New System.Drawing.Point(20, 159)
        Me.MainTab_TextTpg_TextColorFld.Name = "MainTab_TextTpg_TextColorFld"
        Me.MainTab_TextTpg_TextColorFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_TextTpg_TextColorFld.TabIndex = 2
        '
        'MainTab_TextTpg_FontSizeFld
        '
        Me.MainTab_TextTpg_FontSizeFld.Location = New System.Drawing.Point(20, 88)
        Me.MainTab_TextTpg_FontSizeFld.Name = "MainTab_TextTpg_FontSizeFld"
        Me.MainTab_TextTpg_FontSizeFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_TextTpg_FontSizeFld.TabIndex = 1
        '
        'MainTab_TextTpg_FontNameFld
        '
        Me.MainTab_TextTpg_FontNameFld.Location = New System.Drawing.Point(20, 17)
        Me.MainTab_TextTpg_FontNameFld.Name = "MainTab_TextTpg_FontNameFld"
        Me.MainTab_TextTpg_FontNameFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_TextTpg_FontNameFld.TabIndex = 0
        '
        'MainTab_BackgroundTpg
        '
        Me.MainTab_BackgroundTpg.Controls.Add(Me.MainTab_BackgroundTpg_BackgroundColorFld)
        Me.MainTab_BackgroundTpg.Controls.Add(Me.MainTab_BackgroundTpg_BackgroundPatternFld)
        Me.MainTab_BackgroundTpg.Location = New System.Drawing.Point(4, 26)
        Me.MainTab_BackgroundTpg.Name = "MainTab_BackgroundTpg"
        Me.MainTab_BackgroundTpg.Padding = New System.Windows.Forms.Padding(3)
        Me.MainTab_BackgroundTpg.Size = New System.Drawing.Size(900, 379)
        Me.MainTab_BackgroundTpg.TabIndex = 2
        Me.MainTab_BackgroundTpg.Text = "Background#"
        Me.MainTab_BackgroundTpg.UseVisualStyleBackColor = True
        '
        'MainTab_BackgroundTpg_BackgroundColorFld
        '
        Me.MainTab_BackgroundTpg_BackgroundColorFld.Location = New System.Drawing.Point(6, 72)
        Me.MainTab_BackgroundTpg_BackgroundColorFld.Name = "MainTab_BackgroundTpg_BackgroundColorFld"
        Me.MainTab_BackgroundTpg_BackgroundColorFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_BackgroundTpg_BackgroundColorFld.TabIndex = 2
        '
        'MainTab_BackgroundTpg_BackgroundPatternFld
        '
        Me.MainTab_BackgroundTpg_BackgroundPatternFld.Location = New System.Drawing.Point(6, 6)
        Me.MainTab_BackgroundTpg_BackgroundPatternFld.Name = "MainTab_BackgroundTpg_BackgroundPatternFld"
        Me.MainTab_BackgroundTpg_BackgroundPatternFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_BackgroundTpg_BackgroundPatternFld.TabIndex = 1
        '
        'MainTab_BordersTpg
        '
        Me.MainTab_BordersTpg.Controls.Add(Me.MainTab_BordersTpg_RightBorderColorFld)
        Me.MainTab_BordersTpg.Controls.Add(Me.MainTab_BordersTpg_RightBorderWidthFld)
        Me.MainTab_BordersTpg.Controls.Add(Me.MainTab_BordersTpg_RightBorderLineTypeFld)
        Me.MainTab_BordersTpg.Controls.Add(Me.MainTab_BordersTpg_LeftBorderColorFld)
        Me.MainTab_BordersTpg.Controls.Add(Me.MainTab_BordersTpg_LeftBorderWidthFld)
        Me.MainTab_BordersTpg.Controls.Add(Me.MainTab_BordersTpg_LeftBorderLineTypeFld)
        Me.MainTab_BordersTpg.Controls.Add(Me.MainTab_BordersTpg_BottomBorderColorFld)
        Me.MainTab_BordersTpg.Controls.Add(Me.MainTab_BordersTpg_BottomBorderWidthFld)
        Me.MainTab_BordersTpg.Controls.Add(Me.MainTab_BordersTpg_BottomBorderLineTypeFld)
        Me.MainTab_BordersTpg.Controls.Add(Me.MainTab_BordersTpg_TopBorderColorFld)
        Me.MainTab_BordersTpg.Controls.Add(Me.MainTab_BordersTpg_TopBorderWidthFld)
        Me.MainTab_BordersTpg.Controls.Add(Me.MainTab_BordersTpg_TopBorderLineTypeFld)
        Me.MainTab_BordersTpg.Location = New System.Drawing.Point(4, 26)
        Me.MainTab_BordersTpg.Name = "MainTab_BordersTpg"
        Me.MainTab_BordersTpg.Padding = New System.Windows.Forms.Padding(3)
        Me.MainTab_BordersTpg.Size = New System.Drawing.Size(900, 379)
        Me.MainTab_BordersTpg.TabIndex = 3
        Me.MainTab_BordersTpg.Text = "Borders#"
        Me.MainTab_BordersTpg.UseVisualStyleBackColor = True
        '
        'MainTab_BordersTpg_RightBorderColorFld
        '
        Me.MainTab_BordersTpg_RightBorderColorFld.Location = New System.Drawing.Point(497, 336)
        Me.MainTab_BordersTpg_RightBorderColorFld.Name = "MainTab_BordersTpg_RightBorderColorFld"
        Me.MainTab_BordersTpg_RightBorderColorFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_BordersTpg_RightBorderColorFld.TabIndex = 14
        '
        'MainTab_BordersTpg_RightBorderWidthFld
        '
        Me.MainTab_BordersTpg_RightBorderWidthFld.Location = New System.Drawing.Point(486, 270)
        Me.MainTab_BordersTpg_RightBorderWidthFld.Name = "MainTab_BordersTpg_RightBorderWidthFld"
        Me.MainTab_BordersTpg_RightBorderWidthFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_BordersTpg_RightBorderWidthFld.TabIndex = 13
        '
        'MainTab_BordersTpg_RightBorderLineTypeFld
        '
        Me.MainTab_BordersTpg_RightBorderLineTypeFld.Location = New System.Drawing.Point(486, 204)
        Me.MainTab_BordersTpg_RightBorderLineTypeFld.Name = "MainTab_BordersTpg_RightBorderLineTypeFld"
        Me.MainTab_BordersTpg_RightBorderLineTypeFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_BordersTpg_RightBorderLineTypeFld.TabIndex = 12
        '
        'MainTab_BordersTpg_LeftBorderColorFld
        '
        Me.MainTab_BordersTpg_LeftBorderColorFld.Location = New System.Drawing.Point(486, 138)
        Me.MainTab_BordersTpg_LeftBorderColorFld.Name = "MainTab_BordersTpg_LeftBorderColorFld"
        Me.MainTab_BordersTpg_LeftBorderColorFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_BordersTpg_LeftBorderColorFld.TabIndex = 11
        '
        'MainTab_BordersTpg_LeftBorderWidthFld
        '
        Me.MainTab_BordersTpg_LeftBorderWidthFld.Location = New System.Drawing.Point(475, 72)
        Me.MainTab_BordersTpg_LeftBorderWidthFld.Name = "MainTab_BordersTpg_LeftBorderWidthFld"
        Me.MainTab_BordersTpg_LeftBorderWidthFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_BordersTpg_LeftBorderWidthFld.TabIndex = 10
        '
        'MainTab_BordersTpg_LeftBorderLineTypeFld
        '
        Me.MainTab_BordersTpg_LeftBorderLineTypeFld.Location = New System.Drawing.Point(475, 6)
        Me.MainTab_BordersTpg_LeftBorderLineTypeFld.Name = "MainTab_BordersTpg_LeftBorderLineTypeFld"
        Me.MainTab_BordersTpg_LeftBorderLineTypeFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_BordersTpg_LeftBorderLineTypeFld.TabIndex = 9
        '
        'MainTab_BordersTpg_BottomBorderColorFld
        '
        Me.MainTab_BordersTpg_BottomBorderColorFld.Location = New System.Drawing.Point(28, 336)
        Me.MainTab_BordersTpg_BottomBorderColorFld.Name = "MainTab_BordersTpg_BottomBorderColorFld"
        Me.MainTab_BordersTpg_BottomBorderColorFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_BordersTpg_BottomBorderColorFld.TabIndex = 8
        '
        'MainTab_BordersTpg_BottomBorderWidthFld
        '
        Me.MainTab_BordersTpg_BottomBorderWidthFld.Location = New System.Drawing.Point(17, 270)
        Me.MainTab_BordersTpg_BottomBorderWidthFld.Name = "MainTab_BordersTpg_BottomBorderWidthFld"
        Me.MainTab_BordersTpg_BottomBorderWidthFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_BordersTpg_BottomBorderWidthFld.TabIndex = 7
        '
        'MainTab_BordersTpg_BottomBorderLineTypeFld
        '
        Me.MainTab_BordersTpg_BottomBorderLineTypeFld.Location = New System.Drawing.Point(17, 204)
        Me.MainTab_BordersTpg_BottomBorderLineTypeFld.Name = "MainTab_BordersTpg_BottomBorderLineTypeFld"
        Me.MainTab_BordersTpg_BottomBorderLineTypeFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_BordersTpg_BottomBorderLineTypeFld.TabIndex = 6
        '
        'MainTab_BordersTpg_TopBorderColorFld
        '
        Me.MainTab_BordersTpg_TopBorderColorFld.Location = New System.Drawing.Point(17, 138)
        Me.MainTab_BordersTpg_TopBorderColorFld.Name = "MainTab_BordersTpg_TopBorderColorFld"
        Me.MainTab_BordersTpg_TopBorderColorFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_BordersTpg_TopBorderColorFld.TabIndex = 5
        '
        'MainTab_BordersTpg_TopBorderWidthFld
        '
        Me.MainTab_BordersTpg_TopBorderWidthFld.Location = New System.Drawing.Point(6, 72)
        Me.MainTab_BordersTpg_TopBorderWidthFld.Name = "MainTab_BordersTpg_TopBorderWidthFld"
        Me.MainTab_BordersTpg_TopBorderWidthFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_BordersTpg_TopBorderWidthFld.TabIndex = 4
        '
        'MainTab_BordersTpg_TopBorderLineTypeFld
        '
        Me.MainTab_BordersTpg_TopBorderLineTypeFld.Location = New System.Drawing.Point(6, 6)
        Me.MainTab_BordersTpg_TopBorderLineTypeFld.Name = "MainTab_BordersTpg_TopBorderLineTypeFld"
        Me.MainTab_BordersTpg_TopBorderLineTypeFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_BordersTpg_TopBorderLineTypeFld.TabIndex = 3
        '
        'MainTab_PaddingTpg
        '
        Me.MainTab_PaddingTpg.Controls.Add(Me.MainTab_PaddingTpg_RightPaddingFld)
        Me.MainTab_PaddingTpg.Controls.Add(Me.MainTab_PaddingTpg_LeftPaddingFld)
        Me.MainTab_PaddingTpg.Controls.Add(Me.MainTab_PaddingTpg_BottomPaddingFld)
        Me.MainTab_PaddingTpg.Controls.Add(Me.MainTab_PaddingTpg_TopPaddingFld)
        Me.MainTab_PaddingTpg.Location = New System.Drawing.Point(4, 26)
        Me.MainTab_PaddingTpg.Name = "MainTab_PaddingTpg"
        Me.MainTab_PaddingTpg.Padding = New System.Windows.Forms.Padding(3)
        Me.MainTab_PaddingTpg.Size = New System.Drawing.Size(900, 379)
        Me.MainTab_PaddingTpg.TabIndex = 4
        Me.MainTab_PaddingTpg.Text = "Padding#"
        Me.MainTab_PaddingTpg.UseVisualStyleBackColor = True
        '
        'MainTab_PaddingTpg_RightPaddingFld
        '
        Me.MainTab_PaddingTpg_RightPaddingFld.Location = New System.Drawing.Point(17, 204)
        Me.MainTab_PaddingTpg_RightPaddingFld.Name = "MainTab_PaddingTpg_RightPaddingFld"
        Me.MainTab_PaddingTpg_RightPaddingFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_PaddingTpg_RightPaddingFld.TabIndex = 10
        '
        'MainTab_PaddingTpg_LeftPaddingFld
        '
        Me.MainTab_PaddingTpg_LeftPaddingFld.Location = New System.Drawing.Point(17, 138)
        Me.MainTab_PaddingTpg_LeftPaddingFld.Name = "MainTab_PaddingTpg_LeftPaddingFld"
        Me.MainTab_PaddingTpg_LeftPaddingFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_PaddingTpg_LeftPaddingFld.TabIndex = 9
        '
        'MainTab_PaddingTpg_BottomPaddingFld
        '
        Me.MainTab_PaddingTpg_BottomPaddingFld.Location = New System.Drawing.Point(6, 72)
        Me.MainTab_PaddingTpg_BottomPaddingFld.Name = "MainTab_PaddingTpg_BottomPaddingFld"
        Me.MainTab_PaddingTpg_BottomPaddingFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_PaddingTpg_BottomPaddingFld.TabIndex = 8
        '
        'MainTab_PaddingTpg_TopPaddingFld
        '
        Me.MainTab_PaddingTpg_TopPaddingFld.Location = New System.Drawing.Point(6, 6)
        Me.MainTab_PaddingTpg_TopPaddingFld.Name = "MainTab_PaddingTpg_TopPaddingFld"
        Me.MainTab_PaddingTpg_TopPaddingFld.Size = New System.Drawing.Size(448, 60)
        Me.MainTab_PaddingTpg_TopPaddingFld.TabIndex = 7
        '
        'MainTab_GeneralTpg_NameFld
        '
        Me.MainTab_GeneralTpg_NameFld.BackColor = System.Drawing.Color.Gainsboro
        Me.MainTab_GeneralTpg_NameFld.Location = New System.Drawing.Point(550, 22)
        Me.MainTab_GeneralTpg_NameFld.Name = "MainTab_GeneralTpg_NameFld"
        Me.MainTab_GeneralTpg_NameFld.Size = New System.Drawing.Size(332, 27)
        Me.MainTab_GeneralTpg_NameFld.TabIndex = 0
        Me.MainTab_GeneralTpg_NameFld.Value = ""
        '
        'MainTab_GeneralTpg_NameLbl
        '
        Me.MainTab_GeneralTpg_NameLbl.AutoSize = True
        Me.MainTab_GeneralTpg_NameLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MainTab_GeneralTpg_NameLbl.Location = New System.Drawing.Point(24, 29)
        Me.MainTab_GeneralTpg_NameLbl.Name = "MainTab_GeneralTpg_NameLbl"
        Me.MainTab_GeneralTpg_NameLbl.Size = New System.Drawing.Size(46, 17)
        Me.MainTab_GeneralTpg_NameLbl.TabIndex = 1
        Me.MainTab_GeneralTpg_NameLbl.Text = "Label1"
        '
        'DataTableCellStyleEditor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.MainTab)
        Me.Name = "DataTableCellStyleEditor"
        Me.Size = New System.Drawing.Size(914, 413)
        Me.MainTab.ResumeLayout(False)
        Me.MainTab_GeneralTpg.ResumeLayout(False)
        Me.MainTab_GeneralTpg.PerformLayout()
        Me.MainTab_TextTpg.ResumeLayout(False)
        Me.MainTab_BackgroundTpg.ResumeLayout(False)
        Me.MainTab_BordersTpg.ResumeLayout(False)
        Me.MainTab_PaddingTpg.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MainTab As System.Windows.Forms.TabControl
    Friend WithEvents MainTab_GeneralTpg As System.Windows.Forms.TabPage
    Friend WithEvents MainTab_TextTpg As System.Windows.Forms.TabPage
    Friend WithEvents MainTab_TextTpg_FontNameFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_TextTpg_FontBoldFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_TextTpg_VerticalAlignmentFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_TextTpg_HorizontalAlignmentFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_TextTpg_TextColorFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_TextTpg_FontSizeFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_TextTpg_FontItalicFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_TextTpg_FontUnderlinedFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_TextTpg_FormatFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_TextTpg_WrapTextFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_BackgroundTpg As System.Windows.Forms.TabPage
    Friend WithEvents MainTab_BackgroundTpg_BackgroundPatternFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_BackgroundTpg_BackgroundColorFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_BordersTpg As System.Windows.Forms.TabPage
    Friend WithEvents MainTab_BordersTpg_TopBorderWidthFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_BordersTpg_TopBorderLineTypeFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_BordersTpg_TopBorderColorFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_BordersTpg_BottomBorderColorFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_BordersTpg_BottomBorderWidthFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_BordersTpg_BottomBorderLineTypeFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_BordersTpg_RightBorderColorFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_BordersTpg_RightBorderWidthFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_BordersTpg_RightBorderLineTypeFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_BordersTpg_LeftBorderColorFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_BordersTpg_LeftBorderWidthFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_BordersTpg_LeftBorderLineTypeFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_PaddingTpg As System.Windows.Forms.TabPage
    Friend WithEvents MainTab_PaddingTpg_RightPaddingFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_PaddingTpg_LeftPaddingFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_PaddingTpg_BottomPaddingFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_PaddingTpg_TopPaddingFld As Ui.StylePropertyEditor
    Friend WithEvents MainTab_GeneralTpg_NameLbl As System.Windows.Forms.Label
    Friend WithEvents MainTab_GeneralTpg_NameFld As Ui.TextField

End Class
End Namespace
