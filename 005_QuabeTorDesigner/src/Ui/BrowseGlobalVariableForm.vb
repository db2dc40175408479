' Shows a picker dialog that lists the global variables in name order and returns the one the user
' chooses. A case-insensitive substring typed into the filter field narrows the list. Construction
' sizes and localizes the form, runs the base initialization, then fills the list. Layout puts the
' filter at the top, the buttons at the bottom right and the list between them. Every filter
' change rebuilds the list under a data lock, and Value holds a variable only after the dialog
' closes with OK.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Data

Namespace Ui
Friend Class BrowseGlobalVariableForm
    Inherits BaseForm

    ''' <summary>
    ''' Set only by OkayBtn_Click from the selected item's Tag; stays Nothing when the dialog is
    ''' cancelled.
    ''' </summary>
    Protected Friend Value As GlobalVariableStructure = Nothing

    ' Regular-style font shared by all list items; replaced on each reload.
    Private ItemFont As Font = Nothing

    Friend Sub New()
        Me.InitializeComponent()
        Me.Initialize()
    End Sub

    Friend Overrides Sub Initialize()
        Me.Width = Me.DpiContext.Scale(750)
        Me.Height = Me.DpiContext.Scale(650)
        Me.CenterToParent()

        Me.Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.BrowseGlobalVariableForm.Title@]")
        Me.ItemsLvw_NameClm.Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.BrowseGlobalVariableForm.ItemsLvw.NameClm@]")

        Call MyBase.Initialize()

        Me.ReloadItems()
    End Sub

    Friend Overrides Sub PerformLayouting()
        Call MyBase.PerformLayouting()

        ' The image list is rebuilt on every layout pass so the icon size follows the current DPI
        ' scale; this key must match the ImageKey assigned in ReloadItems.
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
            ' Cancel sits 10 scaled pixels from the bottom-right corner and OK 3 pixels to its
            ' left, e.g. at scale 1 with client width 734: Cancel.Left = 734-10-28 = 696, OK.Left
            ' = 696-3-28 = 665.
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
            ' Bold here applies to the column header; items get a regular-style copy of this font
            ' in ReloadItems.
            .Font = Me.DpiContext.Scale(FontManager.GetNormalUiFont(10, FontStyle.Bold))
            .Width = Me.FilterFld.Width
            ' The list fills the gap between the filter and the buttons, leaving 10 scaled pixels
            ' above and below.
            .Height = Me.OkayBtn.Top - Me.FilterFld.Bottom - Me.DpiContext.Scale(20)
            .Left = Me.DpiContext.Scale(10)
            .Top = Me.FilterFld.Bottom + Me.DpiContext.Scale(10)

            Me.ItemsLvw_NameClm.Width = Me.DpiContext.Scale(670)
        End With
    End Sub

    Private Sub ReloadItems()
        Dim item As ListViewItem = Nothing
        ' Lowercased once so the match against lowercased names ignores case; an empty filter lets
        ' every variable through.
        Dim filter As String = Me.FilterFld.Value.ToLower

        ' The lock is held for the whole enumeration of the shared GlobalVariables collection.
        Using DataContext.CreateLock

            Me.ItemsLvw.Items.Clear()

            ' Items were cleared just above, so no remaining item still uses the old font when it
            ' is disposed.
            If Me.ItemFont IsNot Nothing Then
                Me.ItemFont.Dispose()
            End If
            Me.ItemFont = New Font(Me.ItemsLvw.Font, FontStyle.Regular)

            For Each variable As GlobalVariableStructure In (From qVariable In DataContext.GlobalVariables
                                                            Select qVariable
                                                            Order By qVariable.Name)
                With variable
                    If filter = String.Empty OrElse (.Name.ToLower.Contains(filter)) Then
                        item = New ListViewItem
                        ' The leading space pads the name away from the icon.
                        item.Text = Strings.Space(1) & .Name
                        item.ImageKey = "Image.Variable.016"
                        item.Font = Me.ItemFont
                        item.Tag = variable

                        Me.ItemsLvw.Items.Add(item)
                    End If
                End With
            Next
        End Using
    End Sub

    Private Sub OkayBtn_Click(sender As Object, e As EventArgs) Handles OkayBtn.Click
        ' Only a single selection is accepted; otherwise the click does nothing and the dialog
        ' stays open.
        If Me.ItemsLvw.SelectedItems.Count = 1 Then

            Me.Value = Me.ItemsLvw.SelectedItems(0).Tag

            Me.DialogResult = DialogResult.OK

            Me.Close()
        End If
    End Sub

    Private Sub BrowseGlobalVariableForm_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' Cleared after disposal so a repeated Disposed call does not dispose the font twice.
        If Me.ItemFont IsNot Nothing Then
            Me.ItemFont.Dispose()
            Me.ItemFont = Nothing
        End If
    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As EventArgs) Handles CancelBtn.Click
        Me.DialogResult = DialogResult.Cancel

        Me.Close()
    End Sub

    Private Sub ItemsLvw_DoubleClick(sender As Object, e As EventArgs) Handles ItemsLvw.DoubleClick
        ' Count is used as a Boolean, so any non-zero count passes.
        If Me.ItemsLvw.SelectedItems.Count Then
            Me.OkayBtn.PerformClick()
        End If
    End Sub

    Private Sub FilterFld_ValueChanged() Handles FilterFld.ValueChanged
        Me.ReloadItems()
    End Sub

    Private Sub FilterFld_EnterPressed() Handles FilterFld.EnterPressed
        ' Enter confirms only when the filter leaves exactly one match, selecting it first so OK's
        ' single-selection check passes.
        If Me.ItemsLvw.Items.Count = 1 Then
            Me.ItemsLvw.Items(0).Selected = True

            Me.OkayBtn.PerformClick()
        End If
    End Sub

End Class
End Namespace
