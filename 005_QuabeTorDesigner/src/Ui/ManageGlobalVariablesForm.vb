' A dialog lists global variables sorted by name, showing each name and its value's code, and lets
' the user create, edit or delete them. Create and edit open a second dialog, and delete calls the
' server connector. After any successful change, the list is rebuilt from freshly reloaded data
' while the data lock is held. The layout stacks three small buttons at the top right, pins the
' okay button to the bottom right and fills the rest with the list, with every size going through
' DPI scaling.
Imports QuabeTor.Interop

Namespace Ui
Friend Class ManageGlobalVariablesForm
    Inherits BaseForm

    ''' <summary>
    ''' Holds the list's font between layout passes; each pass hands it to ApplyScaledFont together
    ''' with a regular Segoe UI 10 base font.
    ''' </summary>
    Private _itemsFont As Font

#Region "Initialize"

    Friend Sub New()

        InitializeComponent()
        Initialize()

    End Sub

    Friend Overrides Sub Initialize()

        Me.Width = Me.DpiContext.Scale(650)
        Me.Height = Me.DpiContext.Scale(400)
        Me.CenterToParent()

        Me.Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.ManageGlobalVariablesForm.Title@]")

        Me.ReloadItems()

        MyBase.Initialize()

    End Sub

    Friend Overrides Sub PerformLayouting()

        MyBase.PerformLayouting()

        With Me.ImagesIlt
            .Images.Clear()
            .ImageSize = New Size(Me.DpiContext.Scale(16), Me.DpiContext.Scale(16))
            .Images.Add("Image.Variable.016", My.Resources.Image_VbNet_016)
        End With

        With Me.CreateBtn
            .Width = Me.DpiContext.Scale(28)
            .Height = Me.DpiContext.Scale(26)
            .Top = Me.DpiContext.Scale(10)
            ' Keeps a scaled 10 px margin from the right edge: at scale 1 with a client width of
            ' 634, Left is 634 - 10 - 28 = 596.
            .Left = Me.ClientRectangle.Width - Me.DpiContext.Scale(10) - .Width
        End With

        With Me.EditBtn
            .Width = Me.CreateBtn.Width
            .Height = Me.CreateBtn.Height
            ' Each following button sits one scaled pixel below the previous one, forming a
            ' vertical strip.
            .Top = Me.CreateBtn.Bottom + Me.DpiContext.Scale(1)
            .Left = Me.CreateBtn.Left
        End With

        With Me.DeleteBtn
            .Width = Me.CreateBtn.Width
            .Height = Me.CreateBtn.Height
            .Top = Me.EditBtn.Bottom + Me.DpiContext.Scale(1)
            .Left = Me.CreateBtn.Left
        End With

        With Me.OkayBtn
            .Width = Me.CreateBtn.Width
            .Height = Me.CreateBtn.Height
            .Top = Me.ClientRectangle.Height - .Height - Me.DpiContext.Scale(10)
            .Left = Me.CreateBtn.Left
        End With

        With Me.ItemsLvw
            .Top = Me.DpiContext.Scale(10)
            .Left = Me.DpiContext.Scale(10)
            ' The list starts at 10 and ends 10 short of the buttons: with CreateBtn.Left at 596,
            ' the width is 576 and the right edge is 586.
            .Width = Me.CreateBtn.Left - Me.DpiContext.Scale(20)
            .Height = Me.ClientRectangle.Height - Me.DpiContext.Scale(20)
            Me.DpiContext.ApplyScaledFont(Me.ItemsLvw, Me._itemsFont, New Font("Segoe UI", 10, FontStyle.Regular))
        End With
        Me.ItemsLvw_NameClm.Width = Me.DpiContext.Scale(250)
        Me.ItemsLvw_ValueClm.Width = Me.DpiContext.Scale(275)

    End Sub

#End Region

    Private Sub ReloadItems()

        ' Supporting data is reloaded and read under the same lock, so the rows reflect the data
        ' just fetched.
        Using Data.DataContext.CreateLock()

            Data.DataContext.ReloadSupportingData()

            Dim lItems = Me.ItemsLvw.Items
            lItems.Clear()

            Dim lItem As ListViewItem = Nothing
            For Each lGlobalVariable In (From qGlobalVariable In Data.DataContext.GlobalVariables
                                          Order By qGlobalVariable.Name)

                lItem = New ListViewItem()
                ' A leading space offsets the name text from the icon.
                lItem.Text = Space(1) & lGlobalVariable.Name & ""
                lItem.SubItems.Add(lGlobalVariable.Value.Code)
                lItem.ImageKey = "Image.Variable.016"
                ' The entity itself is kept on the row, so edit and delete read it back from the
                ' first selected item.
                lItem.Tag = lGlobalVariable

                lItems.Add(lItem)
            Next

        End Using

    End Sub

    Private Sub OkayBtn_Click(sender As Object, e As EventArgs) Handles OkayBtn.Click
        Me.Close()
    End Sub

    Private Sub CreateBtn_Click(sender As Object, e As EventArgs) Handles CreateBtn.Click

        Using lo_GlobalVariableForm As New GlobalVariableForm()
            ' The list is rebuilt only when the dialog returns OK; a cancel leaves it untouched.
            If (lo_GlobalVariableForm.ShowDialog() = DialogResult.OK) Then
                Me.ReloadItems()
            End If
        End Using

    End Sub

    Private Sub EditBtn_Click(sender As Object, e As EventArgs) Handles EditBtn.Click

        If (Me.ItemsLvw.SelectedItems.Count = 0) Then Exit Sub

        Using lo_GlobalVariableForm As New GlobalVariableForm()
            ' Only the first selected item is edited, even when several are selected.
            If (lo_GlobalVariableForm.ShowDialog(Me.ItemsLvw.SelectedItems(0).Tag) = DialogResult.OK) Then
                Me.ReloadItems()
            End If
        End Using

    End Sub

    Private Sub DeleteBtn_Click(sender As Object, e As EventArgs) Handles DeleteBtn.Click

        If (Me.ItemsLvw.SelectedItems.Count = 0) Then Exit Sub

        Using Data.DataContext.CreateLock()

            Try
                Using New UiProcessingStatusContext()

                    Runtime.RuntimeContext.ServerConnector.Delete(CType(Me.ItemsLvw.SelectedItems(0).Tag, RootEntityStructure))

                End Using
            Catch e_Exception As Connectors.ServerNotificationException
                ' A server notification is shown and the handler exits without reloading, so the
                ' list still shows the item.
                NotificationForm.Show(e_Exception.Notification)
                Exit Sub
            End Try

            Me.ReloadItems()

        End Using

    End Sub

    Private Sub ItemsLvw_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles ItemsLvw.MouseDoubleClick

        If (Me.ItemsLvw.SelectedItems.Count = 0) Then Exit Sub

        ' Reuses the edit handler, which ignores its sender and event arguments.
        Me.EditBtn_Click(Nothing, Nothing)
    End Sub

End Class
End Namespace
