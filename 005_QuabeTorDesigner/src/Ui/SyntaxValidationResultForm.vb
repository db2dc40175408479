' Read-only dialog that shows a code listing set up as VB.NET, with the validation errors for that
' code listed above it, each tagged with its line number. The constructor pairs each message with
' the line number at the same index, so the number array must be at least as long as the message
' array. Layout uses fixed positions scaled from an 800 by 600 design.
Imports QuabeTor.Designer.Runtime
Namespace Ui
	Friend Class SyntaxValidationResultForm
		Friend Sub New(pCode As String, pErrorMessages As String(), pErrorMessageLineNumbers As Integer())
            ' This call is required by the designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call.
            Initialize()

            Me.CodeEdt.Content = pCode
            Me.CodeEdt.IsReadOnly = True
            Me.CodeEdt.InitializeVbNet()

            Dim vBuffer As System.Text.StringBuilder = New System.Text.StringBuilder()
            For I As Integer = 0 To pErrorMessages.Count - 1
                ' An empty line goes before every entry but the first, so entries are separated by
                ' a blank line without a leading one.
                If vBuffer.Length > 0 Then Call vBuffer.AppendLine()

                Call vBuffer.AppendLine("Line " + pErrorMessageLineNumbers(I).ToString("0000") + ": " + pErrorMessages(I))
            Next
            Me.ErrorMessagesFld.Text = vBuffer.ToString()
            ' This puts the caret at the start with no selection, so the text does not show as
            ' highlighted.
            Me.ErrorMessagesFld.Select(0, 0)
        End Sub

		Friend Overrides Overloads Sub Initialize()
			Me.Width = Me.DpiContext.Scale(800)
			Me.Height = Me.DpiContext.Scale(600)
			Me.CenterToParent()

            Me.Text = RuntimeContext.Localize("[@Designer.Ui.SyntaxValidationResultForm.Title@]")
            Me.MessageLbl.Text = RuntimeContext.Localize("[@Designer.Ui.SyntaxValidationResultForm.MessageLabel.Text@]")

            MyBase.Initialize()
		End Sub
		Friend Overrides Sub PerformLayouting()
			MyBase.PerformLayouting()

            With Me.MessageLbl
                .Width = Me.DpiContext.Scale(757)
                .Height = Me.DpiContext.Scale(23)
                .Left = Me.DpiContext.Scale(13)
                .Top = Me.DpiContext.Scale(14)
            End With
            With Me.ErrorMessagesFld
                .Width = Me.DpiContext.Scale(757)
                .Height = Me.DpiContext.Scale(113)
                .Left = Me.DpiContext.Scale(15)
                .Top = Me.DpiContext.Scale(42)
            End With
            With Me.CodeEdt
                .Width = Me.DpiContext.Scale(757)
                .Height = Me.DpiContext.Scale(356)
                .Left = Me.DpiContext.Scale(15)
                .Top = Me.DpiContext.Scale(161)
            End With
            With Me.OkayBtn
                .Width = Me.DpiContext.Scale(28)
                .Height = Me.DpiContext.Scale(26)
                .Left = Me.DpiContext.Scale(745)
                .Top = Me.DpiContext.Scale(523)
                .Image = Me.DpiContext.Scale(My.Resources.Image_Okay_016)
            End With
		End Sub
		Private Sub OkayBtn_Click(sender As Object, e As EventArgs) Handles OkayBtn.Click
			Me.Close()
		End Sub
	End Class
End Namespace
