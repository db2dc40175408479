' Shows a dialog that lists the local variable names from Data.DataContext, sorted and narrowed by
' the text in FilterFld, and returns the chosen name in VariableName with an OK dialog result.
' Initialize sizes, centers and localizes the form, then fills the list, and every change of the
' filter rebuilds the list through ReloadItems. PerformLayouting places the controls in DPI-scaled
' pixels, with the filter on top, the two buttons at the lower right and the list filling the
' space between.
Namespace Ui
Friend Class BrowseLocalVariableForm
    Inherits BaseForm

    ''' <summary>
    ''' Holds a name only after OK is accepted; on cancel it keeps its empty default.
    ''' </summary>
    Protected Friend VariableName As String = String.Empty

    Friend Sub New()
        MyBase.New

        Call Me.InitializeComponent()
        Call Me.Initialize()
    End Sub

    Friend Overrides Sub Initialize()
        Me.Width = Me.DpiContext.Scale(750)
        Me.Height = Me.DpiContext.Scale(650)

        Call Me.CenterToParent()

        Me.Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.BrowseLocalVariableForm.Title@]")
        Me.ItemsLvw_NameClm.Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.BrowseLocalVariableForm.ItemsLvw.NameClm@]")

        MyBase.Initialize()

        Call Me.ReloadItems()
    End Sub

    Friend Overrides Sub PerformLayouting()
        MyBase.PerformLayouting()

        With Me.ImagesIlt
            .Images.Clear()
            .ImageSize = New Size(Me.DpiContext.Scale(16), Me.DpiContext.Scale(16))
            .Images.Add("Image.Variable.016", My.Resources.Image_Variable_016)
        End With
        With Me.FilterFld
            .Width = Me.ClientRectangle.Width - Me.DpiContext.Scale(20)
            .Height = Me.DpiContext.Scale(27)
            .Left = Me.DpiContext.Scale(10)
            .Top = Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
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
        With Me.ItemsLvw
            .Font = Me.DpiContext.Scale(FontManager.GetNormalUiFont(10,FontStyle.Bold))
            .Width = Me.FilterFld.Width
            ' The list runs from 10 scaled pixels below the filter to 10 above the buttons, so the
            ' 20 subtracted covers both gaps.
            .Height = Me.OkayBtn.Top - Me.FilterFld.Bottom - Me.DpiContext.Scale(20)
            .Left = Me.DpiContext.Scale(10)
            .Top = Me.FilterFld.Bottom + Me.DpiContext.Scale(10)
        End With
        With Me.ItemsLvw_NameClm
            .Width = Me.DpiContext.Scale(670)
        End With
    End Sub

    Private Sub ReloadItems()
        Dim qItem As Windows.Forms.ListViewItem = Nothing
        Dim qFilter As String = Me.FilterFld.Value.ToLower

        ' Old items are kept before clearing so that their fonts, each created per item below, can
        ' be disposed once they are no longer shown.
        Dim qOldItems As Windows.Forms.ListViewItem() = Me.ItemsLvw.Items.Cast(Of Windows.Forms.ListViewItem).ToArray()

        Me.ItemsLvw.Items.Clear()

        For Each qOldItem As Windows.Forms.ListViewItem In qOldItems
            qOldItem.Font.Dispose()
        Next

        For Each qVariableName As String In (From qLocalName In Data.DataContext.GetLocalVariableNames Order By qLocalName)
            ' Matching is a case-insensitive substring test: the filter "Cnt" becomes "cnt" and
            ' keeps "loopCnt", and an empty filter keeps every name.
            If qFilter = String.Empty OrElse qVariableName.ToLower.Contains(qFilter) Then
                qItem = New Windows.Forms.ListViewItem
                ' The leading space only pads the displayed text; Tag keeps the bare name that
                ' OkayBtn_Click returns.
                qItem.Text = Space(1) & qVariableName
                qItem.ImageKey = "Image.Variable.016"
                qItem.Font = New Font(Me.ItemsLvw.Font, FontStyle.Regular)
                qItem.Tag = qVariableName
                Me.ItemsLvw.Items.Add(qItem)
            End If
        Next
    End Sub

    Private Sub OkayBtn_Click(sender As Object, e As EventArgs) Handles OkayBtn.Click
        ' Nothing happens unless exactly one item is selected, so the dialog stays open when
        ' nothing is selected.
        If (Me.ItemsLvw.SelectedItems.Count = 1) Then
            Me.VariableName = Me.ItemsLvw.SelectedItems(0).Tag

            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As EventArgs) Handles CancelBtn.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ItemsLvw_DoubleClick(sender As Object, e As EventArgs) Handles ItemsLvw.DoubleClick
        If (Me.ItemsLvw.SelectedItems.Count <> 0) Then
            ' A double-click confirms through the OK handler, so the single-selection check and
            ' the setting of the result stay in one place.
            Me.OkayBtn.PerformClick()
        End If
    End Sub

    Private Sub FilterFld_ValueChanged() Handles FilterFld.ValueChanged
        Call Me.ReloadItems()
    End Sub

    Private Sub FilterFld_EnterPressed() Handles FilterFld.EnterPressed
        ' Enter confirms only when the filter has narrowed the list to a single name, and that
        ' item is selected first so the OK handler accepts it.
        If (Me.ItemsLvw.Items.Count = 1) Then
            Me.ItemsLvw.Items(0).Selected = True
            Me.OkayBtn.PerformClick()
        End If
    End Sub
End Class
End Namespace
