' Shows the global modules held by DataContext in a DPI-scaled list, sorted by name, and lets the
' user create, edit or delete them. ReloadItems clears and refills the list under a DataContext
' lock after reloading supporting data. It runs at initialization and again after each successful
' create, edit or delete. Create and edit open GlobalModuleForm, and edit passes the module stored
' in the selected item's Tag. Delete sends that same object to the server connector.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime

Namespace Ui
Friend Class ManageGlobalModulesForm

    ''' <summary>
    ''' Passed to DpiContext.ApplyScaledFont on every layout pass, together with a new Segoe UI 10
    ''' font.
    ''' </summary>
    Private _itemsFont As Drawing.Font

    Friend Sub New()
        Me.InitializeComponent()
        Me.Initialize()
    End Sub

#Region "Base setup"

    ''' <summary>
    ''' The list is populated here, before the base Initialize call.
    ''' </summary>
    Friend Overrides Sub Initialize()
        Me.Width = Me.DpiContext.Scale(650)
        Me.Height = Me.DpiContext.Scale(400)
        Me.CenterToParent()

        Me.Text = RuntimeContext.Localize("[@Designer.Ui.ManageGlobalModulesForm.Title@]")

        ' Populate
        Me.ReloadItems()

        MyBase.Initialize()
    End Sub

    Friend Overrides Sub PerformLayouting()
        MyBase.PerformLayouting()

        ' Update images
        With Me.ImagesIlt
            .Images.Clear()
            ' The image list is rebuilt on each layout so icon size follows the current scale. The
            ' key added here must match the ImageKey that ReloadItems assigns.
            .ImageSize = New Drawing.Size(Me.DpiContext.Scale(16), Me.DpiContext.Scale(16))
            .Images.Add("Image.VbNet.016", My.Resources.Resources.Image_VbNet_016)
        End With

        With Me.CreateBtn
            .Width = Me.DpiContext.Scale(28)
            .Height = Me.DpiContext.Scale(26)
            .Top = Me.DpiContext.Scale(10)
            ' Pins the button column to the right edge. For example, at scale 1 with a client
            ' width of 634, Left is 634 - 10 - 28 = 596.
            .Left = Me.ClientRectangle.Width - Me.DpiContext.Scale(10) - .Width
        End With
        With Me.EditBtn
            .Width = Me.CreateBtn.Width
            .Height = Me.CreateBtn.Height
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
            ' The OK button is pinned to the bottom edge of the client area, with a 10-unit
            ' margin.
            .Top = Me.ClientRectangle.Height - .Height - Me.DpiContext.Scale(10)
            .Left = Me.CreateBtn.Left
        End With

        With Me.ItemsLvw
            .Top = Me.DpiContext.Scale(10)
            .Left = Me.DpiContext.Scale(10)
            ' Leaves a 10-unit left margin and a 10-unit gap before the buttons. With
            ' CreateBtn.Left at 596, Width is 576, so the list ends at 586.
            .Width = Me.CreateBtn.Left - Me.DpiContext.Scale(20)
            .Height = Me.ClientRectangle.Height - Me.DpiContext.Scale(20)

            Me.DpiContext.ApplyScaledFont(Me.ItemsLvw, Me._itemsFont, New Drawing.Font("Segoe UI", 10, FontStyle.Regular))
        End With
        With Me.ItemsLvw_NameClm
            .Width = Me.DpiContext.Scale(512)
        End With
    End Sub

#End Region

#Region "Implementation"

    Private Sub ReloadItems()
        ' The lock covers both the reload and the enumeration of GlobalModules.
        Using DataContext.CreateLock
            DataContext.ReloadSupportingData()

            Dim item As ListViewItem = Nothing
            With Me.ItemsLvw.Items
                .Clear()

                For Each qGlobalModule In (From qItem In DataContext.GlobalModules Order By qItem.Name)
                    item = New ListViewItem
                    ' The leading space pads the name away from the icon.
                    item.Text = Space(1) & qGlobalModule.Name
                    item.ImageKey = "Image.VbNet.016"
                    ' EditBtn and DeleteBtn read the module object back from Tag. Delete casts it
                    ' to RootEntityStructure.
                    item.Tag = qGlobalModule
                    .Add(item)
                Next
            End With
        End Using
    End Sub

    Private Sub OkayBtn_Click(sender As Object, e As EventArgs) Handles OkayBtn.Click
        Me.Close()
    End Sub

    Private Sub CreateBtn_Click(sender As Object, e As EventArgs) Handles CreateBtn.Click
        Using form As New GlobalModuleForm
            If form.ShowDialog() = DialogResult.OK Then
                Me.ReloadItems()
            End If
        End Using
    End Sub

    Private Sub EditBtn_Click(sender As Object, e As EventArgs) Handles EditBtn.Click
        ' Only the first selected item is edited.
        If Me.ItemsLvw.SelectedItems.Count = 0 Then Exit Sub

        Using form As New GlobalModuleForm
            If form.ShowDialog(Me.ItemsLvw.SelectedItems(0).Tag) = DialogResult.OK Then
                Me.ReloadItems()
            End If
        End Using
    End Sub

    Private Sub DeleteBtn_Click(sender As Object, e As EventArgs) Handles DeleteBtn.Click
        ' With nothing selected, no delete is attempted.
        If Me.ItemsLvw.SelectedItems.Count = 0 Then Exit Sub

        Using DataContext.CreateLock
            Try
                Using New UiProcessingStatusContext()
                    RuntimeContext.ServerConnector.Delete(
                        DirectCast(Me.ItemsLvw.SelectedItems(0).Tag, RootEntityStructure)
                    )
                End Using
            Catch ex As Connectors.ServerNotificationException
                ' On a server notification, the message is shown and the method exits without
                ' reloading, so the list stays unchanged.
                NotificationForm.Show(ex.Notification)

                Exit Sub
            End Try
            Me.ReloadItems()
        End Using
    End Sub

    Private Sub ItemsLvw_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles ItemsLvw.MouseDoubleClick
        If Me.ItemsLvw.SelectedItems.Count = 0 Then Exit Sub
        ' Reuses the edit handler. The Nothing arguments are harmless because that handler never
        ' reads sender or e.
        EditBtn_Click(Nothing, Nothing)
    End Sub

#End Region

End Class
End Namespace
