' A modal picker that lists the variable names of the cached datasources and returns the chosen
' one as a reference holding the datasource id and the variable name. Initialize sets the size,
' title and column captions, runs the base initialization, then fills the list. PerformLayouting
' places every control relative to the client area. Each filter change rebuilds the list. The OK
' button, a double click and Enter in the filter all end in OkayBtn_Click, which stores the
' selected row's Tag in Value and closes with OK.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Data
Imports QuabeTor.Interop

Namespace Ui
Friend Class BrowseDatasourceVariableForm
    ''' <summary>
    ''' Stays Nothing unless the dialog closes through OK with exactly one row selected, so callers
    ''' should read it only after DialogResult.OK.
    ''' </summary>
    Protected Friend Value As DatasourceVariableReferenceStructure = Nothing

#Region "Construction"
    Friend Sub New()
        InitializeComponent()

        Me.Initialize()
    End Sub

    Friend Overrides Sub Initialize()
        Me.Width = Me.DpiContext.Scale(750)
        Me.Height = Me.DpiContext.Scale(650)
        Me.CenterToParent()
        Me.Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceVariableForm.Title@]")
        Me.ItemsLvw_NameClm.Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceVariableForm.ItemsLvw.NameClm@]")
        Me.ItemsLvw_DatasourceClm.Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceVariableForm.ItemsLvw.DatasourceClm@]")

        MyBase.Initialize()

        ' The first fill uses whatever the filter field holds at this point.
        Me.ReloadItems()
    End Sub

    Friend Overrides Sub PerformLayouting()
        MyBase.PerformLayouting()

        With Me.ImagesIlt
            .Images.Clear()
            .ImageSize = New Size(Me.DpiContext.Scale(16), Me.DpiContext.Scale(16))
            .Images.Add("Image.Variable.016", My.Resources.Image_Variable_016)
        End With

        With Me.FilterFld
            ' Leaves a 10-pixel scaled margin on each side; e.g. a client width of 734 at scale 1
            ' gives 714.
            .Width = Me.ClientRectangle.Width - Me.DpiContext.Scale(2 * 10)
            .Height = Me.DpiContext.Scale(27)
            .Left = Me.DpiContext.Scale(10)
            .Top = Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With

        With Me.CancelBtn
            .Width = Me.DpiContext.Scale(28)
            .Height = Me.DpiContext.Scale(26)
            ' Cancel is pinned to the bottom-right corner with a 10-pixel margin, and OK is placed
            ' 3 pixels to its left.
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
            ' The list fills the gap between the filter and the buttons, with 10 pixels above and
            ' below; e.g. a filter bottom of 37 and an OK top of 600 give 600 - 37 - 20 = 543.
            .Height = Me.OkayBtn.Top - Me.FilterFld.Bottom - Me.DpiContext.Scale(2 * 10)
            .Left = Me.DpiContext.Scale(10)
            .Top = Me.FilterFld.Bottom + Me.DpiContext.Scale(10)
        End With
        Me.ItemsLvw_NameClm.Width = Me.DpiContext.Scale(360)
        Me.ItemsLvw_DatasourceClm.Width = Me.DpiContext.Scale(310)
    End Sub
#End Region

#Region "GUI Handling"
    Private Sub ReloadItems()
        Dim oItem As ListViewItem = Nothing
        ' Lowercased once here so the match below is a case-insensitive substring test.
        Dim sFilter As String = Me.FilterFld.Value.ToLower()

        ' The lock is held while DataContext.DatasourceCaches is enumerated.
        Using DataContext.CreateLock()
            ' The list is rebuilt from scratch on every filter change, which also drops the
            ' current selection.
            ' Each item has a font of its own, released with it.
            For Each oOldItem As ListViewItem In Me.ItemsLvw.Items
                oOldItem.Font.Dispose()
            Next
            Me.ItemsLvw.Items.Clear()

            ' Datasources are sorted by name and variables within each one by name, so rows stay
            ' grouped by datasource.
            For Each qDatasourceCache As DatasourceCacheStructure In (From qDatasourceCache2 As DatasourceCacheStructure In DataContext.DatasourceCaches Order By qDatasourceCache2.Datasource.Name)
                For Each sVariableName As String In (From sVariableName1 As String In qDatasourceCache.VariableNames Order By sVariableName1)
                    ' A row matches on either column; e.g. "cust" keeps every variable of a
                    ' datasource named "Customers" as well as any variable containing "cust".
                    If (sFilter = String.Empty OrElse qDatasourceCache.Datasource.Name.ToLower().Contains(sFilter) OrElse sVariableName.ToLower().Contains(sFilter)) Then
                        oItem = New ListViewItem()
                        oItem.Text = Space(1) & sVariableName
                        With oItem
                            .SubItems.Add(qDatasourceCache.Datasource.Name)
                            .ImageKey = "Image.Variable.016"
                            ' A regular-weight copy of the bold list font.
                            .Font = New Font(Me.ItemsLvw.Font, FontStyle.Regular)

                            ' The Tag carries the reference that OkayBtn_Click hands back through
                            ' Value.
                            .Tag = New DatasourceVariableReferenceStructure()
                            With DirectCast(.Tag, DatasourceVariableReferenceStructure)
                                .DatasourceId = qDatasourceCache.Datasource.Id
                                .VariableName = sVariableName
                            End With
                        End With

                        Me.ItemsLvw.Items.Add(oItem)
                    End If
                Next
            Next
        End Using
    End Sub
#End Region

#Region "Eventhandling"
    Private Sub OkayBtn_Click(sender As Object, e As EventArgs) Handles OkayBtn.Click
        ' With zero or several rows selected, the click does nothing and the dialog stays open.
        If (Me.ItemsLvw.SelectedItems.Count = 1) Then
            Me.Value = Me.ItemsLvw.SelectedItems.Item(0).Tag

            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As EventArgs) Handles CancelBtn.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ItemsLvw_DoubleClick(sender As Object, e As EventArgs) Handles ItemsLvw.DoubleClick
        If (Me.ItemsLvw.SelectedItems.Count <> 0) Then
            ' Goes through the OK button, so its single-selection check still applies.
            Me.OkayBtn.PerformClick()
        End If
    End Sub

    Private Sub FilterFld_ValueChanged() Handles FilterFld.ValueChanged
        Me.ReloadItems()
    End Sub

    Private Sub FilterFld_EnterPressed() Handles FilterFld.EnterPressed
        ' Enter accepts only when the filter leaves exactly one row, which it selects first.
        If (Me.ItemsLvw.Items.Count = 1) Then
            Me.ItemsLvw.Items(0).Selected = True
            Me.OkayBtn.PerformClick()
        End If
    End Sub
#End Region
End Class
End Namespace
