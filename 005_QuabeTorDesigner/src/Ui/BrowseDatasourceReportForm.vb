' A modal picker that lists every report of every datasource cache, narrows the list by a typed
' filter and hands the chosen report back through Value with an OK dialog result. The constructor
' builds the controls, then Initialize sets size and localized texts and fills the list.
' PerformLayouting places the controls relative to each other. Each filter change rebuilds the
' list through ReloadItems, and double-click or Enter in the filter both end in the OK button's
' click handler.
Imports QuabeTor.Designer.Data
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Runtime

Namespace Ui
Partial Friend Class BrowseDatasourceReportForm

	Friend Sub New()
		MyBase.New()
		Me.InitializeComponent()
		' Runs after InitializeComponent so the controls exist before their texts are set and the
		' list is filled.
		Me.Initialize()
	End Sub

	''' <summary>
	''' Stays Nothing unless the OK path assigns it, so callers should read it only after
	''' DialogResult.OK.
	''' </summary>
	Protected Friend Value As DatasourceReportStructure = Nothing

	Friend Overrides Sub Initialize()
		MyBase.Width = Me.DpiContext.Scale(750.0F)
		MyBase.Height = Me.DpiContext.Scale(650.0F)
		MyBase.CenterToParent()

		Me.Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceReportForm.Title@]")

		Me.ItemsLvw_NameClm.Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceReportForm.ItemsLvw.NameClm@]")
		Me.ItemsLvw_ReportIdClm.Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceReportForm.ItemsLvw.ReportIdClm@]")
		Me.ItemsLvw_DatasourceClm.Text = RuntimeContext.Localize("[@Designer.Ui.BrowseDatasourceReportForm.ItemsLvw.DatasourceClm@]")

		MyBase.Initialize()

		' Filling comes last, using whatever the filter field holds at that moment.
		Me.ReloadItems()
	End Sub

	Friend Overrides Sub PerformLayouting()
		MyBase.PerformLayouting()

		With Me.ImagesIlt
			.Images.Clear()
			.ImageSize = New Size(Me.DpiContext.Scale(16.0F), Me.DpiContext.Scale(16.0F))

			.Images.Add("Image.DatasourceElement.016", My.Resources.Image_DatasourceElement_016)
		End With

		With Me.FilterFld
			' The filter spans the client width less a scaled 10-pixel margin on each side.
			.Width = (Me.ClientRectangle.Width - Me.DpiContext.Scale(20.0F))
			.Height = Me.DpiContext.Scale(27.0F)
			.Left = Me.DpiContext.Scale(10.0F)
			.Top = Me.DpiContext.Scale(10.0F)

			.PerformLayouting()
		End With

		With Me.CancelBtn
			.Width = Me.DpiContext.Scale(28.0F)
			.Height = Me.DpiContext.Scale(26.0F)
			.Left = (Me.ClientRectangle.Width - Me.DpiContext.Scale(10.0F) - .Width)
			.Top = (Me.ClientRectangle.Height - Me.DpiContext.Scale(10.0F) - .Height)
			.Image = Me.DpiContext.Scale(My.Resources.Image_Cancel_016)
		End With

		With Me.OkayBtn
			.Width = Me.CancelBtn.Width
			.Height = Me.CancelBtn.Height
			' OK sits 3 scaled pixels left of Cancel and shares its size and top.
			.Left = (Me.CancelBtn.Left - Me.DpiContext.Scale(3.0F) - .Width)
			.Top = Me.CancelBtn.Top
			.Image = Me.DpiContext.Scale(My.Resources.Image_Okay_016)
		End With

		With Me.ItemsLvw
			.Font = Me.DpiContext.Scale(FontManager.GetNormalUiFont(10.0F, FontStyle.Bold))
			.Width = Me.FilterFld.Width
			' The list fills the gap between filter and buttons with 10 scaled pixels on each
			' side: at scale 1 the filter bottom is 37, so the top is 47 and the bottom is
			' OkayBtn.Top minus 10.
			.Height = ((Me.OkayBtn.Top - Me.FilterFld.Bottom) - Me.DpiContext.Scale(20.0F))
			.Left = Me.DpiContext.Scale(10.0F)
			.Top = (Me.FilterFld.Bottom + Me.DpiContext.Scale(10.0F))
		End With

		Me.ItemsLvw_NameClm.Width = Me.DpiContext.Scale(220.0F)
		Me.ItemsLvw_ReportIdClm.Width = Me.DpiContext.Scale(220.0F)
		Me.ItemsLvw_DatasourceClm.Width = Me.DpiContext.Scale(220.0F)
	End Sub

	Private Sub ReloadItems()
		Dim lItem As ListViewItem = Nothing
		' Both the filter and the compared texts are lowercased, so matching ignores case.
		Dim lFilter As String = Me.FilterFld.Value.ToLower()

		' The lock is held for the whole time the caches are read.
		Using lDataContext = DataContext.CreateLock()

			' The list is rebuilt on every filter change, which drops any current selection. Each item
			' has a font of its own, released with it.
			For Each lOldItem As ListViewItem In Me.ItemsLvw.Items
				lOldItem.Font.Dispose()
			Next
			Me.ItemsLvw.Items.Clear()

			' Datasources are ordered by name, and reports by name within each datasource.
			For Each qDatasourceCache In DataContext.DatasourceCaches.OrderBy(Function(q) q.Datasource.Name)
				For Each qReport In qDatasourceCache.Reports.Select(Function(q) q).OrderBy(Function(q) q.Name)
					' An empty filter keeps every report. Otherwise a report shows if its
					' datasource name, its name or its id contains the filter.
					If (lFilter = String.Empty OrElse qDatasourceCache.Datasource.Name.ToLower().Contains(lFilter) OrElse qReport.Name.ToLower().Contains(lFilter) OrElse qReport.ReportId.ToLower().Contains(lFilter)) Then
						lItem = New ListViewItem()
						lItem.Text = (Space(1) & qReport.Name)

						With lItem
							.SubItems.Add(qReport.ReportId)
							.SubItems.Add(qDatasourceCache.Datasource.Name)

							.ImageKey = "Image.DatasourceElement.016"
							.Font = New Font(Me.ItemsLvw.Font, FontStyle.Regular)

							' The report travels on the item so the OK handler can return it.
							.Tag = qReport
						End With

						Me.ItemsLvw.Items.Add(lItem)
					End If
				Next
			Next

		End Using
	End Sub

	Private Sub OkayBtn_Click(sender As Object, e As EventArgs) Handles OkayBtn.Click
		' With no selection the click does nothing and the dialog stays open.
		If (Me.ItemsLvw.SelectedItems.Count = 1) Then
			Me.Value = DirectCast(Me.ItemsLvw.SelectedItems(0).Tag, DatasourceReportStructure)

			MyBase.DialogResult = DialogResult.OK

			MyBase.Close()
		End If
	End Sub

	Private Sub CancelBtn_Click(sender As Object, e As EventArgs) Handles CancelBtn.Click
		MyBase.DialogResult = DialogResult.Cancel

		MyBase.Close()
	End Sub

	Private Sub ItemsLvw_DoubleClick(sender As Object, e As EventArgs) Handles ItemsLvw.DoubleClick
		If (Me.ItemsLvw.SelectedItems.Count = 0) Then
			Return
		End If

		' Double-click confirms through the OK handler, so its single-selection rule applies here
		' too.
		Me.OkayBtn.PerformClick()
	End Sub

	Private Sub FilterFld_ValueChanged() Handles FilterFld.ValueChanged
		Me.ReloadItems()
	End Sub

	Private Sub FilterFld_EnterPressed() Handles FilterFld.EnterPressed
		' Enter confirms only when the filter has narrowed the list to one item, which is selected
		' first so the OK check passes.
		If (Me.ItemsLvw.Items.Count = 1) Then
			Me.ItemsLvw.Items(0).Selected = True

			Me.OkayBtn.PerformClick()
		End If
	End Sub

End Class
End Namespace
