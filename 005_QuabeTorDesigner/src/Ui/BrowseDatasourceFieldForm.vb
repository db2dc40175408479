' Shows a dialog that lists the fields of the cached datasources, narrowed by required datasource
' features and by filter text, and returns the chosen field as a datasource id plus field name.
' Initialize sizes, centres and localizes the form, then calls ReloadItems, which rebuilds the
' list under a data lock. Setting RequiredFeatures runs Initialize again, so the list always
' matches the current requirements. Each filter change reloads the list. The OK button, a
' double-click, or Enter with exactly one match copies the selected item's Tag into Value and
' closes with DialogResult.OK.
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime

Namespace Ui
Partial Friend Class BrowseDatasourceFieldForm
    Inherits BaseForm

#Region "Properties"
    ''' <summary>
    ''' An empty array means no feature restriction, so ReloadItems lists every datasource.
    ''' </summary>
    Private m_RequiredFeatures() As QuabeTor.Interop.DatasourceFeature = {}
    Friend Property RequiredFeatures() As QuabeTor.Interop.DatasourceFeature()
        Get
            Return Me.m_RequiredFeatures
        End Get
        Set(value As QuabeTor.Interop.DatasourceFeature())
            Me.m_RequiredFeatures = value
            ' Re-running Initialize resizes, recentres and reloads, so the list reflects the new
            ' features at once.
            Me.Initialize()
        End Set
    End Property
#End Region

    Friend Sub New()
        MyBase.New()

        'This call is required by the designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        Me.Initialize()
    End Sub

    Friend Overrides Sub Initialize()
        MyBase.Width = Me.DpiContext.Scale(750)
        MyBase.Height = Me.DpiContext.Scale(650)
        MyBase.CenterToParent()

        Me.Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceFieldForm.Title@]")
        Me.ItemsLvw_NameClm.Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceFieldForm.ItemsLvw.NameClm@]")
        Me.ItemsLvw_DatasourceClm.Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceFieldForm.ItemsLvw.DatasourceClm@]")
        MyBase.Initialize()

        ' The list is loaded last, after the title, column texts and base initialization are done.
        Me.ReloadItems()
    End Sub
    Friend Overrides Sub PerformLayouting()
        MyBase.PerformLayouting()

        With Me.ImagesIlt
            .Images.Clear()
            .ImageSize = New Size(Me.DpiContext.Scale(16), Me.DpiContext.Scale(16))

            .Images.Add("Image.DatasourceField.016", My.Resources.Image_DatasourceField_016)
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
            ' Cancel is anchored bottom-right with a scaled 10 px margin, and OK sits 3 px to its
            ' left at the same size.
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
            ' The list fills the gap between the filter and the buttons with 10 px on each side:
            ' its top is FilterFld.Bottom + 10, so its bottom is OkayBtn.Top - 10.
            .Height = Me.OkayBtn.Top - Me.FilterFld.Bottom - Me.DpiContext.Scale(20)
            .Left = Me.DpiContext.Scale(10)
            .Top = Me.FilterFld.Bottom + Me.DpiContext.Scale(10)

            Me.ItemsLvw_NameClm.Width = Me.DpiContext.Scale(360)
            Me.ItemsLvw_DatasourceClm.Width = Me.DpiContext.Scale(310)
        End With
    End Sub

#Region "Methods"
    Private Sub ReloadItems()
        Dim tItem As ListViewItem = Nothing
        ' The filter is lowercased once, and the datasource and field names are lowercased before
        ' Contains, which makes matching case-insensitive.
        Dim tFilter As String = Me.FilterFld.Value.ToLower

        ' The lock is held for the whole clear-and-rebuild, so DatasourceCaches and their field
        ' names are read while locked.
        Using DataContext.CreateLock()
            ' Each item has a font of its own, released with it.
            For Each tOldItem As ListViewItem In Me.ItemsLvw.Items
                tOldItem.Font.Dispose()
            Next
            Me.ItemsLvw.Items.Clear()
            For Each qDatasourceCache In From iDatasourceCache In DataContext.DatasourceCaches
                                         Order By iDatasourceCache.Datasource.Name
                ' Datasources are kept when no features are required or when HasFeatures accepts
                ' the whole required set.
                If (Me.RequiredFeatures.Length <= 0 OrElse qDatasourceCache.Datasource.HasFeatures(Me.RequiredFeatures)) Then

                    For Each qFieldName In From iFieldName In qDatasourceCache.FieldNames
                                           Order By iFieldName
                        ' An empty filter keeps every field. Otherwise a match on either name is
                        ' enough: "cust" keeps a field "CustomerId" from any datasource and every
                        ' field of a datasource "Customers".
                        If tFilter = String.Empty OrElse qDatasourceCache.Datasource.Name.ToLower.Contains(tFilter) OrElse qFieldName.ToLower.Contains(tFilter) Then

                            tItem = New ListViewItem()
                            ' The displayed text is padded with one space. The Tag holds the
                            ' unpadded field name, so the returned value is unaffected.
                            tItem.Text = Space(1) & qFieldName
                            With tItem
                                .SubItems.Add(qDatasourceCache.Datasource.Name)
                                .ImageKey = "Image.DatasourceField.016"
                                ' Each item gets a new regular-style font, instead of the list's
                                ' bold font, and ReloadItems disposes it before clearing.
                                .Font = New Font(Me.ItemsLvw.Font, FontStyle.Regular)

                                .Tag = New QuabeTor.Interop.DatasourceFieldReferenceStructure
                                With DirectCast(.Tag, QuabeTor.Interop.DatasourceFieldReferenceStructure)
                                    .DatasourceId = qDatasourceCache.Datasource.Id
                                    .FieldName = qFieldName
                                End With
                            End With

                            Me.ItemsLvw.Items.Add(tItem)
                        End If
                    Next

                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Stays Nothing unless OK accepts a selection, so callers should read it only after
    ''' DialogResult.OK.
    ''' </summary>
    Protected Friend Value As QuabeTor.Interop.DatasourceFieldReferenceStructure = Nothing

    Private Sub OkayBtn_Click(sender As Object, e As EventArgs) Handles OkayBtn.Click
        ' OK acts only with exactly one selected item. Otherwise nothing happens and the dialog
        ' stays open.
        If Me.ItemsLvw.SelectedItems.Count = 1 Then
            Me.Value = DirectCast(Me.ItemsLvw.SelectedItems(0).Tag, QuabeTor.Interop.DatasourceFieldReferenceStructure)

            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub
    Private Sub CancelBtn_Click(sender As Object, e As EventArgs) Handles CancelBtn.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
    Private Sub ItemsLvw_DoubleClick(sender As Object, e As EventArgs) Handles ItemsLvw.DoubleClick
        ' A non-zero selection count is treated as True, and the actual acceptance is left to the
        ' OK handler.
        If Me.ItemsLvw.SelectedItems.Count Then
            Me.OkayBtn.PerformClick()
        End If
    End Sub
    Private Sub FilterFld_ValueChanged() Handles FilterFld.ValueChanged
        Me.ReloadItems()
    End Sub
    Private Sub FilterFld_EnterPressed() Handles FilterFld.EnterPressed
        ' Enter accepts only when the filter has narrowed the list to a single item, selecting it
        ' first so the OK handler finds it.
        If Me.ItemsLvw.Items.Count = 1 Then
            Me.ItemsLvw.Items(0).Selected = True
            Me.OkayBtn.PerformClick()
        End If
    End Sub
#End Region

End Class
End Namespace
