' Shows the global styles in a dialog and lets the user create, edit or delete them. ReloadItems
' refills the list view under a data lock and keeps each row's style object in its Tag. The edit
' and delete handlers read that Tag from the first selected row. Create and edit open a
' DataTableCellStyleForm and reload the list only when it returns OK. Delete sends the style to
' the server connector and reloads unless the server answers with a notification.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Connectors

Namespace Ui
Friend Class ManageGlobalStylesForm

    ''' <summary>
    ''' Passed to DpiContext.ApplyScaledFont together with the list view on every layout pass.
    ''' </summary>
    Private _itemsFont As Font

    Friend Sub New()

        MyBase.New()

        'This call is required by the designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        Initialize()

    End Sub

    ''' <summary>
    ''' Sets the scaled size, centres the dialog, sets the localized title and fills the list, all
    ''' before the base initialization runs.
    ''' </summary>
    Friend Overrides Sub Initialize()

        Width = Me.DpiContext.Scale(650)
        Height = Me.DpiContext.Scale(400)

        CenterToParent()

        Text = RuntimeContext.Localize("[@Designer.Ui.ManageGlobalStylesForm.Title@]")

        ReloadItems()

        MyBase.Initialize()

    End Sub

    Friend Overrides Sub PerformLayouting()

        'LAYOUT

        MyBase.PerformLayouting()

        'IMAGES

        With ImagesIlt

            .Images.Clear()
            .ImageSize = New Size(Me.DpiContext.Scale(16), Me.DpiContext.Scale(16))

            .Images.Add("Image.Style.016", My.Resources.Image_Style_016)

        End With

        'BUTTONS | RIGHT

        With CreateBtn

            .Width = Me.DpiContext.Scale(28)
            .Height = Me.DpiContext.Scale(26)
            .Top = Me.DpiContext.Scale(10)
            ' Right-aligns the button column with a 10-pixel margin; with a client width of 634 at
            ' scale 1, Left is 634 - 10 - 28 = 596.
            .Left = ClientRectangle.Width - Me.DpiContext.Scale(10) - .Width

        End With

        With EditBtn

            .Width = CreateBtn.Width
            .Height = CreateBtn.Height
            ' Edit and Delete stack under Create with a 1-pixel gap and share its size and left
            ' edge.
            .Top = CreateBtn.Bottom + Me.DpiContext.Scale(1)
            .Left = CreateBtn.Left

        End With

        With DeleteBtn

            .Width = CreateBtn.Width
            .Height = CreateBtn.Height
            .Top = EditBtn.Bottom + Me.DpiContext.Scale(1)
            .Left = CreateBtn.Left

        End With

        With OkayBtn

            .Width = CreateBtn.Width
            .Height = CreateBtn.Height
            ' The OK button is pinned to the bottom of the same column, 10 pixels above the client
            ' edge.
            .Top = ClientRectangle.Height - .Height - Me.DpiContext.Scale(10)
            .Left = CreateBtn.Left

        End With

        'ITEMS

        With ItemsLvw

            .Top = Me.DpiContext.Scale(10)
            .Left = Me.DpiContext.Scale(10)
            ' The list starts at 10 and is 20 narrower than the button column's left edge, so it
            ' ends 10 pixels before the buttons; with Create at 596, it spans 10 to 586.
            .Width = CreateBtn.Left - Me.DpiContext.Scale(20)
            .Height = ClientRectangle.Height - Me.DpiContext.Scale(20)
            Me.DpiContext.ApplyScaledFont(ItemsLvw, Me._itemsFont, New Font("Segoe UI", 10.0!, FontStyle.Regular))

            ItemsLvw_NameClm.Width = Me.DpiContext.Scale(250)
            ItemsLvw_TypeClm.Width = Me.DpiContext.Scale(275)

        End With

    End Sub

    Private Sub ReloadItems()

        Dim qItem As ListViewItem = Nothing

        Using (DataContext.CreateLock())

            DataContext.ReloadSupportingData()

            With ItemsLvw.Items

                .Clear()

                ' Support data is reloaded first, then the styles are sorted by name before they
                ' are added.
                For Each qGlobalStyle As GlobalStyleStructure In From qStyle In DataContext.GlobalStyles Order By qStyle.Name

                    qItem = New ListViewItem()
                    qItem.Text = Space(1) & qGlobalStyle.Name

                    ' This is an exact type match, so only GlobalDataTableCellStyleStructure rows
                    ' get a type label; any other type leaves the second column empty.
                    If (qGlobalStyle.GetType() Is GetType(GlobalDataTableCellStyleStructure)) Then
                        qItem.SubItems.Add(RuntimeContext.Localize("[@Designer.Phrase.GlobalStyleType.DataTableCell@]"))
                    End If

                    qItem.ImageKey = "Image.Style.016"

                    ' Later handlers hand this object on unchanged.
                    qItem.Tag = qGlobalStyle

                    .Add(qItem)

                Next

            End With

        End Using

    End Sub

    Private Sub OkayBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OkayBtn.Click

        Me.Close()

    End Sub

    Private Sub CreateBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CreateBtn.Click

        Using qForm As New DataTableCellStyleForm(True)

            If (qForm.ShowDialog() = DialogResult.OK) Then
                ReloadItems()
            End If

        End Using

    End Sub

    Private Sub EditBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles EditBtn.Click

        If (ItemsLvw.SelectedItems.Count = 0) Then
            Exit Sub
        End If

        Using qForm As New DataTableCellStyleForm(True)

            ' Only the first selected row is edited.
            If (qForm.ShowDialog(ItemsLvw.SelectedItems(0).Tag) = DialogResult.OK) Then
                ReloadItems()
            End If

        End Using

    End Sub

    Private Sub DeleteBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DeleteBtn.Click

        If (ItemsLvw.SelectedItems.Count = 0) Then
            Exit Sub
        End If

        Using (DataContext.CreateLock())

            Try

                Using (New UiProcessingStatusContext())

                    RuntimeContext.ServerConnector.Delete(ItemsLvw.SelectedItems(0).Tag)

                End Using

            Catch ex As ServerNotificationException

                ' On a server notification the list is not reloaded; leaving the Using block still
                ' disposes the lock.
                NotificationForm.Show(ex.Notification)

                Exit Sub

            End Try

            ReloadItems()

        End Using

    End Sub

    Private Sub ItemsLvw_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles ItemsLvw.MouseDoubleClick

        If (ItemsLvw.SelectedItems.Count = 0) Then
            Exit Sub
        End If

        ' The edit handler ignores its arguments, so Nothing is passed for both.
        EditBtn_Click(Nothing, Nothing)

    End Sub

End Class
End Namespace
