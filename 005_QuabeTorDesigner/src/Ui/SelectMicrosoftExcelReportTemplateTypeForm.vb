' Dialog that lets the user pick which Excel workbook type a report template uses, offering the
' plain and macro-enabled types in a drop-down. The constructor runs Initialize, which sizes,
' centers and localizes the form, calls the base initialization and then fills the drop-down.
' PerformLayouting anchors the cancel button to the bottom-right corner and places the other
' controls from its bounds. The caller reads SelectedFileType after the dialog closes, and only a
' click on OK changes it.
Imports QuabeTor.Designer.Runtime
Namespace Ui
    Friend Class SelectMicrosoftExcelReportTemplateTypeForm
        ''' <summary>
        ''' Defaults to the plain workbook type, so a cancelled dialog still reports that value.
        ''' </summary>
        Friend Property SelectedFileType As QuabeTor.Interop.FileType = QuabeTor.Interop.FileType.MicrosoftExcelWorkbook
        Friend Sub New()
            ' this call is required by the designer.
            InitializeComponent()

            ' add any initialization after the InitializeComponent() call.
            Initialize()
        End Sub
        Friend Overloads Overrides Sub Initialize()
            Me.Width = Me.DpiContext.Scale(500)
            Me.Height = Me.DpiContext.Scale(130)

            CenterToParent()

            Me.Text = RuntimeContext.Localize("[@Designer.Ui.SelectMicrosoftExcelReportTemplateTypeForm.Title@]")

            Me.TemplateTypeLbl.Text = RuntimeContext.Localize("[@Designer.Ui.SelectMicrosoftExcelReportTemplateTypeForm.TemplateTypeField.Title@]:")

            MyBase.Initialize()

            LoadSupportingData()
        End Sub
        ''' <summary>
        ''' The cancel button is positioned first because the OK button, the drop-down and the label
        ''' all take their coordinates from its bounds.
        ''' </summary>
        Friend Overrides Sub PerformLayouting()
            With Me.CancelBtn
                .Width = Me.DpiContext.Scale(28)
                .Height = Me.DpiContext.Scale(26)
                .Left = Me.ClientRectangle.Width - Me.DpiContext.Scale(10) - .Width
                .Top = Me.ClientRectangle.Height - Me.DpiContext.Scale(10) - .Height
                .Image = Me.DpiContext.Scale(My.Resources.Image_Cancel_016)
            End With

            With Me.OkayBtn
                .Width = Me.CancelBtn.Width
                .Height = Me.CancelBtn.Height
                .Left = Me.CancelBtn.Left - Me.DpiContext.Scale(3) - .Width
                .Top = Me.CancelBtn.Top
                .Image = Me.DpiContext.Scale(My.Resources.Image_Okay_016)
            End With

            With Me.TemplateTypeFld
                .Width = Me.DpiContext.Scale(340)
                .Height = Me.DpiContext.Scale(27)
                .Left = Me.CancelBtn.Right - .Width
                ' CancelBtn.Bottom is the client height minus the scaled 10 margin, so this works
                ' out to that margin: at scale 1 with a client height of 91, 91 - 81 = 10.
                .Top = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
                .PerformLayouting()
            End With

            With Me.TemplateTypeLbl
                ' This is the same expression as the drop-down's top, so the label's left inset
                ' equals the bottom margin.
                .Left = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
                .Top = Me.TemplateTypeFld.Top + Me.DpiContext.Scale(4)
            End With
        End Sub
        Private Sub LoadSupportingData()

            With Me.TemplateTypeFld
                .AddItem(New DropDownItem(RuntimeContext.Localize("[@Designer.Phrase.FileSystem.MicrosoftExcelWorkbookFileType@]"), QuabeTor.Interop.FileType.MicrosoftExcelWorkbook))
                .AddItem(New DropDownItem(RuntimeContext.Localize("[@Designer.Phrase.FileSystem.MicrosoftExcelMacroEnabledWorkbookFileType@]"), QuabeTor.Interop.FileType.MicrosoftExcelMacroEnabledWorkbook))

                .Value = QuabeTor.Interop.FileType.MicrosoftExcelWorkbook
            End With
        End Sub
        Private Sub CancelBtn_Click(sender As Object, e As EventArgs) Handles CancelBtn.Click
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End Sub
        Private Sub OkayBtn_Click(sender As Object, e As EventArgs) Handles OkayBtn.Click
            ' The drop-down's value is copied only on OK, and the Cancel path leaves
            ' SelectedFileType untouched.
            Me.SelectedFileType = CType(Me.TemplateTypeFld.Value, QuabeTor.Interop.FileType)
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End Sub
    End Class
End Namespace
