' A dialog that lists the cultures returned by CultureInfo.GetCultures, sorted by name and then
' display name, and lets the user narrow the list by typing into a filter field. Initialize sizes
' and localizes the form and then fills the list, and every filter change refills it through
' ReloadItems. Each list item carries its CultureInfo in Tag, which the OK button copies into
' Value before closing with DialogResult.OK. Double-click and Enter both go through the OK button,
' so the selection is read in one place.
Namespace Ui
Friend Class BrowseCultureForm
    ''' <summary>
    ''' Read after the dialog closes; it stays Nothing after Cancel, or if OK is pressed without
    ''' exactly one selected item.
    ''' </summary>
    Friend Value As Globalization.CultureInfo

#Region "Initialize"

    Friend Sub New()
        Me.Value = Nothing

        Me.InitializeComponent()
        ' This runs after InitializeComponent because it sets texts on the designer-created
        ' columns.
        Me.Initialize()
    End Sub

    Friend Overrides Sub Initialize()
        Me.Width = Me.DpiContext.Scale(750)
        Me.Height = Me.DpiContext.Scale(650)

        Me.CenterToParent()

        '
        ' Lokalisierung.
        '
        Me.Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.BrowseCultureForm.Title@]")
        Me.ItemsLvw_NameClm.Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.BrowseCultureForm.ItemsLvw.NameClm@]")
        Me.ItemsLvw_DisplayNameClm.Text = Runtime.RuntimeContext.Localize("[@Designer.Ui.BrowseCultureForm.ItemsLvw.DisplayNameClm@]")

        MyBase.Initialize()

        Me.ReloadItems()
    End Sub

    Friend Overrides Sub PerformLayouting()
        MyBase.PerformLayouting()

        ' The image list is rebuilt on each layout pass so that its ImageSize follows the current
        ' DPI scale.
        With Me.ImagesIlt
            .Images.Clear()
            .ImageSize = New Size(Me.DpiContext.Scale(16), Me.DpiContext.Scale(16))
            .Images.Add("Image.Culture.016", My.Resources.Image_Culture_016)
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
            ' The buttons sit in the bottom-right corner with a scaled margin of 10, and OK is
            ' placed 3 scaled pixels left of Cancel.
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
            .Font = Me.DpiContext.Scale(FontManager.GetNormalUiFont(10, FontStyle.Bold))
            .Width = Me.FilterFld.Width
            ' The list fills the space between the filter and the buttons, with a gap of 10 above
            ' and below, hence the 20 subtracted.
            .Height = Me.OkayBtn.Top - Me.FilterFld.Bottom - Me.DpiContext.Scale(20)
            .Left = Me.DpiContext.Scale(10)
            .Top = Me.FilterFld.Bottom + Me.DpiContext.Scale(10)

            Me.ItemsLvw_NameClm.Width = Me.DpiContext.Scale(100)
            ' The display-name column takes the remaining width, leaving 25 scaled pixels free.
            Me.ItemsLvw_DisplayNameClm.Width = Me.ItemsLvw.Width - Me.ItemsLvw_NameClm.Width - Me.DpiContext.Scale(25)
        End With
    End Sub

#End Region

#Region "Reload-Methods"

    Private Sub ReloadItems()
        Dim objItem As ListViewItem = Nothing
        ' The filter is lowered once here and compared against lowered names, so matching ignores
        ' case. An empty filter shows every listed culture.
        Dim strFilter As String = Me.FilterFld.Value.ToLower

        Using grdLock = Data.DataContext.CreateLock()
            ' Every filter change rebuilds the list, which drops the current selection.
            ' Each item has a font of its own, released with it.
            For Each objOldItem As ListViewItem In Me.ItemsLvw.Items
                objOldItem.Font.Dispose()
            Next
            Me.ItemsLvw.Items.Clear()

            For Each qCulture In From objCulture In Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.AllCultures) Order By objCulture.Name, objCulture.DisplayName
                ' Cultures with LCID 127 or 4096 are never listed.
                If qCulture.LCID = 127 OrElse qCulture.LCID = 4096 Then Continue For

                If strFilter = String.Empty OrElse _
                    qCulture.Name.ToLower.Contains(strFilter) OrElse _
                    qCulture.DisplayName.ToLower.Contains(strFilter) Then

                    objItem = New ListViewItem
                    ' A leading space pads the name away from the icon.
                    objItem.Text = Space(1) & qCulture.Name

                    With objItem
                        .SubItems.Add(qCulture.DisplayName)
                        .ImageKey = "Image.Culture.016"
                        ' Each item gets its own regular-weight copy of the bold list font. Items
                        ' therefore show in regular weight while the list font stays bold, and
                        ' that copy is disposed at the next rebuild.
                        .Font = New Font(ItemsLvw.Font, FontStyle.Regular)
                        .Tag = qCulture
                    End With

                    Me.ItemsLvw.Items.Add(objItem)
                End If
            Next
        End Using
    End Sub
#End Region

#Region "Event-Handlers"

    Private Sub OkayBtn_Click(sender As Object, e As EventArgs) Handles OkayBtn.Click
        ' If the selection is not exactly one item, the click does nothing and the dialog stays
        ' open.
        If Me.ItemsLvw.SelectedItems.Count = 1 Then
            Me.Value = DirectCast(Me.ItemsLvw.SelectedItems(0).Tag, Globalization.CultureInfo)
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As EventArgs) Handles CancelBtn.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ItemsLvw_DoubleClick(sender As Object, e As EventArgs) Handles ItemsLvw.DoubleClick
        If Me.ItemsLvw.SelectedItems.Count Then
            Me.OkayBtn.PerformClick()
        End If
    End Sub

    Private Sub FilterFld_ValueChanged() Handles FilterFld.ValueChanged
        Me.ReloadItems()
    End Sub

    Private Sub FilterFld_EnterPressed() Handles FilterFld.EnterPressed
        ' Enter accepts only when the filter leaves exactly one culture, for example a full name
        ' that matches a single entry.
        If Me.ItemsLvw.Items.Count = 1 Then
            Me.ItemsLvw.Items(0).Selected = True
            Me.OkayBtn.PerformClick()
        End If
    End Sub
#End Region

End Class
End Namespace
