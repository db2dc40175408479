' Shows one execution log entry as plain text in a modal dialog: the message, then optional
' additional information and stack trace sections. The constructor sizes and centers the form
' before the base initialization. PerformLayouting pins the close button to the bottom-right
' corner and stretches the content field above it. ShowDialog fills the field before the dialog
' opens, and the close button ends it.
Imports QuabeTor.Designer.Rendering.GdiPlus
Imports QuabeTor.Designer.Runtime
Imports System.Text
Namespace Ui
Friend Class LogEntryForm
    Inherits QuabeTor.Designer.Ui.BaseForm

    Friend Sub New()
        Me.InitializeComponent()
        Me.Initialize()
    End Sub

    Friend Overrides Sub Initialize()

        ' The size is 700 by 300 scaled by the DPI context, and it is set and centered before
        ' MyBase.Initialize runs.
        MyBase.Width = Me.DpiContext.Scale(700.0F)
        MyBase.Height = Me.DpiContext.Scale(300.0F)
        MyBase.CenterToParent()
        Me.Text = RuntimeContext.Localize("[@Designer.Ui.LogEntryForm.Title@]")

        MyBase.Initialize()

    End Sub

    Friend Overrides Sub PerformLayouting()

        MyBase.PerformLayouting()

        With Me.CloseBtn
            .Width = Me.DpiContext.Scale(28.0F)
            .Height = Me.DpiContext.Scale(26.0F)
            .Image = Me.DpiContext.Scale(My.Resources.Image_Okay_016)
            ' The button sits 10 scaled units in from the bottom-right: at scale 1 in a 300-high
            ' client area, Top is 300 - 26 - 10 = 264.
            .Top = Me.ClientRectangle.Height - .Height - Me.DpiContext.Scale(10.0F)
            .Left = Me.ClientRectangle.Width - .Width - Me.DpiContext.Scale(10.0F)
        End With

        With Me.ContentFld
            .Top = Me.DpiContext.Scale(10.0F)
            .Left = Me.DpiContext.Scale(10.0F)
            .Width = Me.ClientRectangle.Width - Me.DpiContext.Scale(20.0F)
            ' The field ends 10 units above the button: with Top 10 and button Top 264, Height is
            ' 264 - 10 - 10 = 244.
            .Height = Me.CloseBtn.Top - .Top - Me.DpiContext.Scale(10.0F)
            .Font = Me.DpiContext.Scale(New Font("Segoe UI", 9.75!, FontStyle.Regular))
        End With

    End Sub

    ''' <summary>
    ''' Shadows the base ShowDialog, so the entry is loaded only when this is called through a
    ''' LogEntryForm reference.
    ''' </summary>
    Public Shadows Function ShowDialog(ByVal pEntry As QuabeTor.Interop.ExecutionLogEntryStructure) As DialogResult

        Dim lContent As String = String.Empty
        Dim lStringBuilder As StringBuilder = New StringBuilder()

        lContent += GdiPlusText.Parse(pEntry.Notification.Message).ToPlainText()
        lStringBuilder.AppendLine(lContent)

        ' Each extra section is added with a blank separator and a heading, and only when its text
        ' is not empty.
        If pEntry.Notification.AdditionalInformation <> String.Empty Then

            lStringBuilder.AppendLine()
            lStringBuilder.AppendLine("ADDITIONAL INFORMATION")
            lStringBuilder.AppendLine(pEntry.Notification.AdditionalInformation)

        End If

        If pEntry.Notification.StackTrace <> String.Empty Then

            lStringBuilder.AppendLine()
            lStringBuilder.AppendLine("STACK TRACE")
            lStringBuilder.AppendLine(pEntry.Notification.StackTrace)

        End If

        Me.ContentFld.Text = lStringBuilder.ToString()
        lStringBuilder = Nothing

        Return MyBase.ShowDialog()

    End Function

    Private Sub CloseBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseBtn.Click
        MyBase.Close()
    End Sub

End Class
End Namespace
