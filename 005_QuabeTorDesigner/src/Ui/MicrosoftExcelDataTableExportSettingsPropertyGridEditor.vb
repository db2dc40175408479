' Edits Excel data table export settings through a stacked property grid. The Value getter builds
' a new settings structure from the field editors, and the setter pushes a structure back into
' them. LoadSupportingData fills the two mode drop-downs and selects their first entries. UpdateUi
' shows or hides fields by the chosen insertion mode and row insertion mode, and committing either
' drop-down reruns it so the fields track the user's choice.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Runtime

Namespace Ui
	Partial Class MicrosoftExcelDataTableExportSettingsPropertyGridEditor
		Inherits StackedPropertyGridEditor

		Public Sub New()
			InitializeComponent()
		End Sub

		''' <summary>
		''' The getter returns a new structure on each call, so changing that object does not change
		''' the fields until it is assigned back.
		''' </summary>
		Friend Property Value As MicrosoftExcelDataTableExportSettingsStructure
			Get
				Dim settings As New MicrosoftExcelDataTableExportSettingsStructure

				With settings
					.InsertionMode = InsertionModeFld.Value
					' Chart settings are kept only in FillMsoChart mode. In WriteToWorksheet mode
					' the result carries Nothing, even if the hidden chart field still holds a
					' value.
					If .InsertionMode = MicrosoftExcelWorkbookDataTableInsertionMode.FillMsoChart Then
						.MsoChartSettings = MsoChartSettingsFld.Value
					Else
						.MsoChartSettings = Nothing
					End If
					.RowInsertionMode = RowInsertionModeFld.Value
					.DeleteRowAbove = DeleteRowAboveFld.Value
					.DeleteRowBelow = DeleteRowBelowFld.Value
					.CreateHeaderFilter = CreateHeaderFilterFld.Value
					' The getter keeps this flag only for WriteToWorksheet together with
					' InsertCells, the same case in which UpdateUi shows its field. For example,
					' FillMsoChart with InsertCells yields False.
					If .InsertionMode = MicrosoftExcelWorkbookDataTableInsertionMode.WriteToWorksheet AndAlso .RowInsertionMode = MicrosoftExcelWorkbookDataTableRowInsertionMode.InsertCells Then
						.SynchronizeCellInsertion = SynchronizeCellInsertionFld.Value
					Else
						.SynchronizeCellInsertion = False
					End If
					.InterpretTextAsHtml = InterpretTextAsHtmlFld.Value
				End With

				Return settings
			End Get

			Set
				' Nothing is replaced by a default structure, so every field is overwritten
				' instead of keeping values from an earlier object.
				If Value Is Nothing Then
					Value = New MicrosoftExcelDataTableExportSettingsStructure
				End If

				InsertionModeFld.Value = Value.InsertionMode
				' The setter copies every value, including ones the getter may drop. A hidden
				' field therefore keeps its value and reappears when the mode is switched back.
				MsoChartSettingsFld.Value = Value.MsoChartSettings
				RowInsertionModeFld.Value = Value.RowInsertionMode
				DeleteRowAboveFld.Value = Value.DeleteRowAbove
				DeleteRowBelowFld.Value = Value.DeleteRowBelow
				CreateHeaderFilterFld.Value = Value.CreateHeaderFilter
				SynchronizeCellInsertionFld.Value = Value.SynchronizeCellInsertion
				InterpretTextAsHtmlFld.Value = Value.InterpretTextAsHtml
			End Set
		End Property

		Friend Overrides Sub LoadSupportingData()
			MyBase.LoadSupportingData()

			With InsertionModeFld
				.ClearItems()
				' Each item pairs a localized caption with its enum value. SelectFirst makes
				' WriteToWorksheet the starting choice.
				.AddItems(New DropDownItem() {New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftExcelWorkbookDataTableInsertionMode.WriteToWorksheet@]", New String() {}), MicrosoftExcelWorkbookDataTableInsertionMode.WriteToWorksheet), New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftExcelWorkbookDataTableInsertionMode.FillMsoChart@]", New String() {}), MicrosoftExcelWorkbookDataTableInsertionMode.FillMsoChart)})
				.SelectFirst()
			End With
			With RowInsertionModeFld
				.ClearItems()
				.AddItems(New DropDownItem() {New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftExcelWorkbookDataTableRowInsertionMode.Overwrite@]", New String() {}), MicrosoftExcelWorkbookDataTableRowInsertionMode.Overwrite), New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftExcelWorkbookDataTableRowInsertionMode.InsertRows@]", New String() {}), MicrosoftExcelWorkbookDataTableRowInsertionMode.InsertRows), New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftExcelWorkbookDataTableRowInsertionMode.InsertCells@]", New String() {}), MicrosoftExcelWorkbookDataTableRowInsertionMode.InsertCells), New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftExcelWorkbookDataTableRowInsertionMode.CopyRows@]", New String() {}), MicrosoftExcelWorkbookDataTableRowInsertionMode.CopyRows), New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftExcelWorkbookDataTableRowInsertionMode.CopyBodyRows@]", New String() {}), MicrosoftExcelWorkbookDataTableRowInsertionMode.CopyBodyRows)})
				.SelectFirst()
			End With
		End Sub

		Friend Overrides Sub UpdateUi()
			' The Using block keeps the grid's update context open across all visibility changes
			' and disposes it at the end, even if an exception is thrown.
			Using Grid.CreateUpdateContext()
				MyBase.UpdateUi()

				' There is no Case Else, so any other insertion mode leaves visibility as the base
				' UpdateUi set it.
				Select Case InsertionModeFld.Value
					Case MicrosoftExcelWorkbookDataTableInsertionMode.WriteToWorksheet
						RowInsertionModeFld.Visible = True
						DeleteRowAboveFld.Visible = True
						DeleteRowBelowFld.Visible = True
						CreateHeaderFilterFld.Visible = True
						' The value is read as the enum type so it can be compared with
						' InsertCells.
						SynchronizeCellInsertionFld.Visible = (RowInsertionModeFld.GetValueAs(Of MicrosoftExcelWorkbookDataTableRowInsertionMode)() = MicrosoftExcelWorkbookDataTableRowInsertionMode.InsertCells)

						MsoChartSettingsFld.Visible = False
						InterpretTextAsHtmlFld.Visible = True
					Case MicrosoftExcelWorkbookDataTableInsertionMode.FillMsoChart
						RowInsertionModeFld.Visible = False
						DeleteRowAboveFld.Visible = False
						DeleteRowBelowFld.Visible = False
						CreateHeaderFilterFld.Visible = False
						SynchronizeCellInsertionFld.Visible = False

						MsoChartSettingsFld.Visible = True
						InterpretTextAsHtmlFld.Visible = False
				End Select
			End Using
		End Sub

		Private Sub InsertionModeFld_ValueCommitted(ByVal pEditor As PropertyGridEditor) Handles InsertionModeFld.ValueCommitted
			UpdateUi()
		End Sub

		''' <summary>
		''' This handler is needed because the visibility of SynchronizeCellInsertionFld depends on
		''' the row insertion mode as well as the insertion mode.
		''' </summary>
		Private Sub RowInsertionModeFld_ValueCommitted(ByVal pEditor As PropertyGridEditor) Handles RowInsertionModeFld.ValueCommitted
			UpdateUi()
		End Sub
	End Class
End Namespace
