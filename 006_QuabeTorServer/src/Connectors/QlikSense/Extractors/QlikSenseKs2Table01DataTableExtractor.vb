' Reshapes an extracted Qlik Sense table of type QsKs2Table01 into two side-by-side blocks, each
' holding three value series and the differences and ratios of the third series against the first
' and the second. PostProcessExtraction builds that layout: it moves and adds columns, computes
' the differences and ratios, puts narrow separator columns between them, writes and merges header
' titles, and trims body rows. ApplyStyles hard-codes column indexes that match this layout, so
' changing the column order in one method means changing the other. Both methods read their
' options through the Visualization property.
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities

Namespace Connectors.QlikSense.Extractors

	''' <summary>
	''' Only PostProcessExtraction and ApplyStyles add behaviour; the constructor and the cell-style
	''' hook pass straight through to QlikSenseKs2TableDataTableExtractor.
	''' </summary>
	Friend Class QlikSenseKs2Table01DataTableExtractor

		Inherits QlikSenseKs2TableDataTableExtractor

#Region "Properties"

		''' <summary>
		''' DirectCast throws InvalidCastException when the constructor received any QsVisualization
		''' other than a QsKs2Table01.
		''' </summary>
		Private ReadOnly Property Visualization As QsKs2Table01
			Get
				Return DirectCast(MyBase.Visualization, QsKs2Table01)
			End Get
		End Property

#End Region

#Region "Constructors"

		Friend Sub New(ByVal pAppConnector As QsAppConnector, ByVal pDatasourceObject As Persistency.Entities.DatasourceObject,
					   ByVal pVisualization As QsVisualization,
					   ByVal pParameters As NamedValueCollection, ByVal pSettings As NamedValueCollection)
			MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pParameters, pSettings)
		End Sub

#End Region

#Region "Methods"

		''' <summary>
		''' Adds nothing on top of the base cell styling.
		''' </summary>
		Protected Overrides Sub ExtractDataTableCellStyle(ByVal pCell As DataTableCell, ByVal pQsCell As QsDataTableCell, pQsRow As QsDataTableRow)

			MyBase.ExtractDataTableCellStyle(pCell, pQsCell, pQsRow)

		End Sub

		''' <summary>
		''' Expects the table as the base leaves it, with row 0 as the header row; the results land
		''' at fixed indexes that ApplyStyles depends on.
		''' </summary>
		Protected Overrides Sub PostProcessExtraction(ByVal pTable As DataTable)

			Dim vEffectiveTitle1 As String = String.Empty
			Dim vEffectiveTitle2 As String = String.Empty
			Dim vEffectiveTitle3 As String = String.Empty

			Dim vRow As DataTableRow = Nothing

			Dim vStyle As Styling.EffectiveDataTableCellStyle = Nothing

			Dim vTitleAlignment As HorizontalContentAlignment = HorizontalContentAlignment.Left
			Dim vNumberAlignment As HorizontalContentAlignment = HorizontalContentAlignment.Left
			Dim vDescriptionAlignment As HorizontalContentAlignment = HorizontalContentAlignment.Left

			' The base post-processing runs before any column is moved, so every index below
			' assumes the layout the base leaves.
			MyBase.PostProcessExtraction(pTable)

			' The three titles label the series and also build the "third-first" and
			' "third-second" difference headers further down.
			vEffectiveTitle1 = GetEffectiveTitle1("PY")
			vEffectiveTitle2 = GetEffectiveTitle2("PL")
			vEffectiveTitle3 = GetEffectiveTitle3("AC")

			vTitleAlignment = Visualization.TitleAlignment
			vNumberAlignment = Visualization.NumberAlignment
			vDescriptionAlignment = Visualization.DescriptionAlignment

			'Add some extra columns

			pTable.MoveColumn(0, 5)

			' Each pass inserts a blank column at 5 and appends one at the end. Four passes give
			' new columns 5–8, push the column moved from 0 to index 9, and add four trailing
			' columns, which sit at 13–16 when the input has nine columns.
			For i As Integer = 1 To 4
				pTable.InsertColumn(5, New DataTableColumn(DataTableColumnWidthType.Automatic))
				pTable.AddColumn(New DataTableColumn(DataTableColumnWidthType.Automatic))
			Next

			For Each vColumn As DataTableColumn In pTable.Columns
				vColumn.SetAutomaticWidth()
			Next

			'Compute new columns
			For i As Integer = 0 To pTable.Rows.Count - 1
				vRow = pTable.Rows(i)
				With vRow
					' Cell 4's style is the template for all eight computed cells; each one gets
					' its own GetCopy instead of the shared instance.
					vStyle = .Cells(4).Style
					With .Cells(5)
						' Row 0 is the header, so its computed cells get only the header type and
						' a style, never a value.
						.Type = If(i <> 0, DataTableCellType.Data, DataTableCellType.DataTopHeader)
						.Style = vStyle.GetCopy()
						If i > 0 Then
							.ValueType = DataTableCellValueType.Raw
							' Difference is cell 4 minus cell 2: for example, 100 and 80 give 20.
							.Value = Convert.ToDouble(vRow.Cells(4).Value) - Convert.ToDouble(vRow.Cells(2).Value)
						End If
					End With
					With .Cells(6)
						.Type = If(i <> 0, DataTableCellType.Data, DataTableCellType.DataTopHeader)
						.Style = vStyle.GetCopy()
						If i > 0 Then
							.ValueType = DataTableCellValueType.Raw
							' Ratio of the difference to cell 2: 20 / 80 = 0.25. Double division
							' by zero yields Infinity or NaN instead of throwing.
							.Value = Convert.ToDouble(vRow.Cells(5).Value) / Convert.ToDouble(vRow.Cells(2).Value)
						End If
					End With
					With .Cells(7)
						.Type = If(i <> 0, DataTableCellType.Data, DataTableCellType.DataTopHeader)
						.Style = vStyle.GetCopy()
						If i > 0 Then
							.ValueType = DataTableCellValueType.Raw
							' Same pattern against cell 3: with 100 and 90, cell 7 is 10 and cell
							' 8 is 10 / 90 ≈ 0.111.
							.Value = Convert.ToDouble(vRow.Cells(4).Value) - Convert.ToDouble(vRow.Cells(3).Value)
						End If
					End With
					With .Cells(8)
						.Type = If(i <> 0, DataTableCellType.Data, DataTableCellType.DataTopHeader)
						.Style = vStyle.GetCopy()
						If i > 0 Then
							.ValueType = DataTableCellValueType.Raw
							.Value = Convert.ToDouble(vRow.Cells(7).Value) / Convert.ToDouble(vRow.Cells(3).Value)
						End If
					End With
					' Cells 13–16 repeat the pattern on cells 10–12: 12−10, its ratio to 10, 12−11
					' and its ratio to 11.
					With .Cells(13)
						.Type = If(i <> 0, DataTableCellType.Data, DataTableCellType.DataTopHeader)
						.Style = vStyle.GetCopy()
						If i > 0 Then
							.ValueType = DataTableCellValueType.Raw
							.Value = Convert.ToDouble(vRow.Cells(12).Value) - Convert.ToDouble(vRow.Cells(10).Value)
						End If
					End With
					With .Cells(14)
						.Type = If(i <> 0, DataTableCellType.Data, DataTableCellType.DataTopHeader)
						.Style = vStyle.GetCopy()
						If i > 0 Then
							.ValueType = DataTableCellValueType.Raw
							.Value = Convert.ToDouble(vRow.Cells(13).Value) / Convert.ToDouble(vRow.Cells(10).Value)
						End If
					End With
					With .Cells(15)
						.Type = If(i <> 0, DataTableCellType.Data, DataTableCellType.DataTopHeader)
						.Style = vStyle.GetCopy()
						If i > 0 Then
							.ValueType = DataTableCellValueType.Raw
							.Value = Convert.ToDouble(vRow.Cells(12).Value) - Convert.ToDouble(vRow.Cells(11).Value)
						End If
					End With
					With .Cells(16)
						.Type = If(i <> 0, DataTableCellType.Data, DataTableCellType.DataTopHeader)
						.Style = vStyle.GetCopy()
						If i > 0 Then
							.ValueType = DataTableCellValueType.Raw
							.Value = Convert.ToDouble(vRow.Cells(15).Value) / Convert.ToDouble(vRow.Cells(11).Value)
						End If
					End With
				End With
			Next

			'Add separator columns
			For i As Integer = 3 To 30 Step 2
				' The loop bound is fixed when the loop starts, so 10 px separators go in at 3, 5,
				' …, 29 (14 columns). Each insert shifts later columns right, so data column k≥3
				' ends up at 2k−2, and 17 columns become 31.
				pTable.InsertColumn(i, New DataTableColumn(DataTableColumnWidthType.PixelsFromExpression, Expression.FromConstant(10)))
				For Each vRow In pTable.Rows
					' Every row, the header included, gets separator styling on the new cell.
					ApplySeparatorCellStyle(vRow.Cells(i))
				Next
			Next

			' Columns 2/4/6 and 18/20/22 now hold the three series. Columns 8 and 12 (24 and 28)
			' hold the differences, 10 and 14 (26 and 30) hold the ratios, and 16 holds the column
			' moved from 0, whose header is cleared.
			With pTable.Rows(0)

				'Set effective titles
				.Cells(2).Value = vEffectiveTitle1
				.Cells(4).Value = vEffectiveTitle2
				.Cells(6).Value = vEffectiveTitle3
				' Each difference title is written to all three cells of its
				' difference–separator–ratio group.
				.Cells(8).Value = vEffectiveTitle3 & "-" & vEffectiveTitle1
				.Cells(9).Value = vEffectiveTitle3 & "-" & vEffectiveTitle1
				.Cells(10).Value = vEffectiveTitle3 & "-" & vEffectiveTitle1
				.Cells(12).Value = vEffectiveTitle3 & "-" & vEffectiveTitle2
				.Cells(13).Value = vEffectiveTitle3 & "-" & vEffectiveTitle2
				.Cells(14).Value = vEffectiveTitle3 & "-" & vEffectiveTitle2
				.Cells(16).Value = String.Empty
				.Cells(18).Value = vEffectiveTitle1
				.Cells(20).Value = vEffectiveTitle2
				.Cells(22).Value = vEffectiveTitle3
				.Cells(24).Value = vEffectiveTitle3 & "-" & vEffectiveTitle1
				.Cells(25).Value = vEffectiveTitle3 & "-" & vEffectiveTitle1
				.Cells(26).Value = vEffectiveTitle3 & "-" & vEffectiveTitle1
				.Cells(28).Value = vEffectiveTitle3 & "-" & vEffectiveTitle2
				.Cells(29).Value = vEffectiveTitle3 & "-" & vEffectiveTitle2
				.Cells(30).Value = vEffectiveTitle3 & "-" & vEffectiveTitle2

			End With

			'Merge the difference titles horizontally

			With pTable.Rows.First
				' Each merge spans the difference, the separator and the ratio cell (for example
				' 8–10), so one title sits over the pair.
				With .Cells(8)
					.MergeHorizontally = True
					.MergedCellCount = 3
					.HorizontallyMergedCellsContentAlignment = vTitleAlignment
				End With
				With .Cells(12)
					.MergeHorizontally = True
					.MergedCellCount = 3
					.HorizontallyMergedCellsContentAlignment = vTitleAlignment
				End With
				With .Cells(24)
					.MergeHorizontally = True
					.MergedCellCount = 3
					.HorizontallyMergedCellsContentAlignment = vTitleAlignment
				End With
				With .Cells(28)
					.MergeHorizontally = True
					.MergedCellCount = 3
					.HorizontallyMergedCellsContentAlignment = vTitleAlignment
				End With
			End With

			'Remove extra rows if there are more rows than expected

			Do While pTable.Rows.Count - 1 > Visualization.MaximumNumberOfBodyRows
				' Row 0 is the header, so at most MaximumNumberOfBodyRows body rows are kept: a
				' limit of 10 with 15 rows removes the last 4.
				pTable.Rows.Remove(pTable.Rows.Last)
			Loop

		End Sub

		''' <summary>
		''' Works in numbered steps whose order matters, because rows and columns are inserted and
		''' removed along the way. Indexes used after the two leading columns are removed are two
		''' lower than those used before.
		''' </summary>
		Protected Overrides Sub ApplyStyles(ByVal pTable As DataTable)

			Dim vSeparatorTextColor As Drawing.Color = Drawing.Color.Empty

			Dim vSeparatorBodyBackgroundColor As Drawing.Color = Drawing.Color.Empty

			Dim vSeparatorBodyTextColor As Drawing.Color = Drawing.Color.Empty

			Dim vFontName As String = String.Empty
			Dim vFontSize As Byte = 12
			Dim vTextColor As Drawing.Color = Drawing.Color.Empty

			Dim vSeparatorColumnsIndexes As New List(Of Integer)

			Dim vNumberFormat As String = String.Empty
			Dim vPercentageFormat As String = String.Empty

			Dim vTitleAlignment As HorizontalContentAlignment = HorizontalContentAlignment.Left
			Dim vNumberAlignment As HorizontalContentAlignment = HorizontalContentAlignment.Left
			Dim vDescriptionAlignment As HorizontalContentAlignment = HorizontalContentAlignment.Left

			Dim vTotalRowFound As Boolean = False

			' 1. Define all colors here

			vSeparatorBodyBackgroundColor = GetLightGray()
			vSeparatorBodyTextColor = GetMediumGray()

			vSeparatorTextColor = GetDarkGray()

			' Holds the 14 separator indexes 3–29 from PostProcessExtraction; later steps use the
			' list to keep body and subtotal borders off those columns.
			For i As Integer = 3 To 30 Step 2
				vSeparatorColumnsIndexes.Add(i)
			Next

			' 2. Get object settings here

			vNumberFormat = Visualization.NumberFormat
			vPercentageFormat = Visualization.PercentageFormat

			vTitleAlignment = Visualization.TitleAlignment
			vNumberAlignment = Visualization.NumberAlignment
			vDescriptionAlignment = Visualization.DescriptionAlignment

			' 3. Remove all borders here, so we can fix them later

			For Each vRow As DataTableRow In pTable.Rows
				For Each vCell As DataTableCell In vRow.Cells
					' Vertical borders are cleared on every cell, and top borders on the header
					' row, so later steps start from a known border state.
					vCell.Style.LeftBorderLineType.SetValue(LineType.None)
					vCell.Style.RightBorderLineType.SetValue(LineType.None)
				Next
			Next

			For Each vCell As DataTableCell In pTable.Rows.First.Cells
				vCell.Style.TopBorderLineType.SetValue(LineType.None)
			Next

			' 4. Apply top, bottom and inside borders to body rows

			If pTable.Rows.Count > 1 Then

				For i As Integer = 1 To pTable.Rows.Count - 1
					For j As Integer = 0 To pTable.Rows(i).Cells.Count - 1
						With pTable.Rows(i).Cells(j)
							If Not vSeparatorColumnsIndexes.Contains(j) Then
								' The first body row gets no top border, so only the separator row
								' added in step 5 divides it from the header; later rows get a
								' light gray line between them.
								If i = 1 Then
									.Style.TopBorderLineType.SetValue(LineType.None)
								Else
									.Style.TopBorderLineType.SetValue(LineType.SingleSolid)
								End If
								.Style.TopBorderColor.SetValue(vSeparatorBodyBackgroundColor)
								.Style.BottomBorderLineType.SetValue(LineType.SingleSolid)
								.Style.BottomBorderColor.SetValue(vSeparatorBodyBackgroundColor)
							End If
						End With
					Next
				Next

			End If

			' 5. Apply separators

			pTable.Rows.Insert(1, New DataTableRow())
			' The new row 1 is a 5 px band under the header with one cell per header cell. Each
			' cell restarts from the style of the header's first cell, with font size 1 and zero
			' vertical padding.
			For i As Integer = 0 To pTable.Rows.First.Cells.Count - 1

				pTable.Rows(1).Cells.Add(pTable.Rows.First.Cells(i).GetCopy())
				pTable.Rows(1).HeightType = DataTableRowHeightType.PixelsFromExpression
				pTable.Rows(1).HeightExpression = Expression.FromConstant(5)

				With pTable.Rows(1).Cells(i)
					.Type = DataTableCellType.DataTopHeader
					.Style = pTable.Rows.First.Cells.First.Style.GetCopy()
					.Style.FontSize.SetValue(1)
					.Style.TopPadding.SetValue(0)
					.Style.BottomPadding.SetValue(0)
					.Style.BottomBorderLineType.SetValue(LineType.None)
					.Value = String.Empty
					.ValueType = DataTableCellValueType.Raw
					' Columns 2/18 (first series) become a light gray bar, 4/20 (second series)
					' get a dark top line, and 6/22 (third series) become a dark bar. The
					' difference, ratio and description columns and the separators between them
					' get a dark top line.
					Select Case i
						Case 2, 18
							.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
							.Style.BackgroundColor.SetValue(vSeparatorBodyBackgroundColor)
							.Style.TopBorderLineType.SetValue(LineType.SingleSolid)
							.Style.TopBorderColor.SetValue(vSeparatorBodyBackgroundColor)
							.Style.TopBorderWidth.SetValue(CDec(1))
							.Style.BottomBorderColor.SetValue(vSeparatorBodyBackgroundColor)
							.Style.BottomBorderLineType.SetValue(LineType.SingleSolid)
							.Style.BottomBorderWidth.SetValue(CDec(1))
						Case 4, 20
							.Style.TopBorderColor.SetValue(vSeparatorTextColor)
							.Style.TopBorderLineType.SetValue(LineType.SingleSolid)
							.Style.TopBorderWidth.SetValue(CDec(1))
							.Style.BottomBorderColor.SetValue(vSeparatorBodyBackgroundColor)
							.Style.BottomBorderLineType.SetValue(LineType.SingleSolid)
							.Style.BottomBorderWidth.SetValue(CDec(1))
						Case 6, 22
							.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
							.Style.BackgroundColor.SetValue(vSeparatorTextColor)
							.Style.TopBorderLineType.SetValue(LineType.SingleSolid)
							.Style.TopBorderColor.SetValue(vSeparatorTextColor)
							.Style.TopBorderWidth.SetValue(CDec(1))
							.Style.BottomBorderColor.SetValue(vSeparatorTextColor)
							.Style.BottomBorderLineType.SetValue(LineType.SingleSolid)
							.Style.BottomBorderWidth.SetValue(CDec(1))
						Case 8, 9, 10, 12, 13, 14, 16, 24, 25, 26, 28, 29, 30
							.Style.TopBorderColor.SetValue(vSeparatorTextColor)
							.Style.TopBorderLineType.SetValue(LineType.SingleSolid)
							.Style.TopBorderWidth.SetValue(CDec(1))
							.Style.BottomBorderLineType.SetValue(LineType.None)
					End Select
				End With

			Next

			' 6. Apply number formats

			For j As Integer = 1 To pTable.Rows.Count - 1
				' The loop starts at row 1, so the 5 px separator row also gets formats, although
				' it holds only empty strings.
				With pTable.Rows(j)
					.Cells(2).Style.Format.SetValue(vNumberFormat)
					.Cells(4).Style.Format.SetValue(vNumberFormat)
					.Cells(6).Style.Format.SetValue(vNumberFormat)
					.Cells(8).Style.Format.SetValue(vNumberFormat)
					.Cells(10).Style.Format.SetValue(vPercentageFormat)
					.Cells(12).Style.Format.SetValue(vNumberFormat)
					.Cells(14).Style.Format.SetValue(vPercentageFormat)
					.Cells(18).Style.Format.SetValue(vNumberFormat)
					.Cells(20).Style.Format.SetValue(vNumberFormat)
					.Cells(22).Style.Format.SetValue(vNumberFormat)
					.Cells(24).Style.Format.SetValue(vNumberFormat)
					.Cells(26).Style.Format.SetValue(vPercentageFormat)
					.Cells(28).Style.Format.SetValue(vNumberFormat)
					.Cells(30).Style.Format.SetValue(vPercentageFormat)
				End With
			Next

			' 7. Apply header and body text alignment

			For j As Integer = 0 To pTable.Rows.Count - 1
				With pTable.Rows(j)
					For k As Integer = 0 To .Cells.Count - 1
						If j = 0 Then
							.Cells(k).Style.HorizontalContentAlignment.SetValue(vTitleAlignment)
						Else
							With .Cells(k)
								' Column 16 is the column moved from 0 and uses description
								' alignment; every other body cell, separators included, uses
								' number alignment.
								If k = 16 Then
									.Style.HorizontalContentAlignment.SetValue(vDescriptionAlignment)
								Else
									.Style.HorizontalContentAlignment.SetValue(vNumberAlignment)
								End If
							End With
						End If
					Next
				End With
			Next

			' 9. Remove total rows or apply custom formatting

			vTotalRowFound = False

			If Visualization.ShowTotalRows Then
				'Remove the top border of the first non-total row after total rows,
				'and apply padding and remove the bottom border of total rows
				For Each vRow As DataTableRow In pTable.Rows
					' Total rows are marked by "t" (in any case) in column 0. The first ordinary
					' row after a run of total rows loses its top border.
					If vTotalRowFound AndAlso vRow.Cells(0).GetDisplayValue().ToLower() <> "t" Then
						For Each vCell As DataTableCell In vRow.Cells
							vCell.Style.TopBorderLineType.SetValue(LineType.None)
						Next
						vTotalRowFound = False
					End If
					' Total rows get 15 bottom padding and no bottom border.
					If vRow.Cells(0).GetDisplayValue().ToLower() = "t" Then
						vTotalRowFound = True
						For Each vCell As DataTableCell In vRow.Cells
							With vCell.Style
								.BottomPadding.SetValue(15)
								.BottomBorderLineType.SetValue(LineType.None)
							End With
						Next
					End If
				Next
			End If

			If Not Visualization.ShowTotalRows Then
				'Remove total rows
				For Each vRow As DataTableRow In pTable.Rows.ToList()
					' The loop walks a ToList snapshot, so removing rows does not disturb the
					' enumeration.
					If vRow.Cells.First.GetDisplayValue().ToLower() = "t" Then
						pTable.Rows.Remove(vRow)
					End If
				Next
			End If

			' 10. Apply subtotal cell styles if needed

			For Each vRow As DataTableRow In pTable.Rows
				' Total rows reach this point only when ShowTotalRows is on, since they were
				' removed otherwise. Each becomes SubTotal and bold, with a dark top line on every
				' column except the separators.
				If vRow.Cells.First.GetDisplayValue().ToLower() = "t" Then
					For i As Integer = 0 To vRow.Cells.Count - 1
						vRow.Cells(i).Type = DataTableCellType.SubTotal
						If Not vSeparatorColumnsIndexes.Contains(i) Then
							With vRow.Cells(i).Style
								.FontBold.SetValue(True)
								.TopBorderLineType.SetValue(LineType.SingleSolid)
								.TopBorderWidth.SetValue(CDec(1))
								.TopBorderColor.SetValue(vSeparatorTextColor)
								.BottomBorderLineType.SetValue(LineType.None)
							End With
						End If
					Next
				End If
			Next

			'Insert a spacer row of DataTopHeader type above the first total row
			If Visualization.ShowTotalRows Then
				For i As Integer = 0 To pTable.Rows.Count - 1
					With pTable.Rows(i)
						' Only the first total row gets a spacer. The With still refers to the
						' total row, so the spacer gets one cell per cell of that row, and Exit
						' For stops the loop before the shifted row is visited again.
						If .Cells.First.GetDisplayValue().ToLower() = "t" Then
							pTable.Rows.Insert(i, New DataTableRow())
							For Each vCell As DataTableCell In .Cells
								pTable.Rows(i).Cells.Add(New DataTableCell())
								With pTable.Rows(i).Cells.Last
									.Type = DataTableCellType.DataTopHeader
									.Style = New Styling.EffectiveDataTableCellStyle()
									.Style.FontSize.SetValue(CDec(1))
									.ValueType = DataTableCellValueType.Raw
									.Value = String.Empty
								End With
								pTable.Rows(i).HeightType = DataTableRowHeightType.PixelsFromExpression
								pTable.Rows(i).HeightExpression = Expression.FromConstant(CShort(10))
							Next
							Exit For
						End If
					End With
				Next
			End If

			' Drops columns 0 and 1, the "t" marker column included, after all total detection is
			' done. From here the series are at 0/2/4 and 16/18/20, the differences at 6/10/22/26,
			' the ratios at 8/12/24/28, the description at 14, and the separators at odd indexes
			' 1–27.
			pTable.RemoveColumn(0)
			pTable.RemoveColumn(0)

			' 11. Add an empty spacer row before the first row, with an empty copy of each cell
			'     of the former first row (so they will align)

			pTable.Rows.Insert(0, New DataTableRow())

			' Copies come from the former header row, now at index 1. Merging is switched off so
			' the title merges below start from single cells.
			For Each vCell As DataTableCell In pTable.Rows(1).Cells
				pTable.Rows.First.Cells.Add(vCell.GetCopy())
				With pTable.Rows.First.Cells.Last
					.Type = DataTableCellType.DataTopHeader
					.Value = String.Empty
					.MergeHorizontally = False
					With .Style
						.BackgroundPattern.SetValue(TexturePattern.None)
						.BottomBorderLineType.SetValue(LineType.None)
					End With
				End With
			Next

			' 12. Add left and right titles

			With pTable.Rows.First.Cells.First
				.Value = Visualization.LeftTitle
				.Style.BottomBorderLineType.SetValue(LineType.SingleSolid)
				.Style.BottomBorderWidth.SetValue(CDec(2))
				.Style.BottomBorderColor.SetValue(vSeparatorTextColor)
				.MergeHorizontally = True
				' Thirteen cells cover the whole left block, 0–12. Without PL only seven remain
				' after step 17 (0, 1 and 4–8).
				.MergedCellCount = If(Visualization.ShowPL, 13, 7)
				.HorizontallyMergedCellsContentAlignment = HorizontalContentAlignment.Centered
			End With

			' Cell 16 starts the right block. When the PL columns are removed it moves to index 10
			' but keeps its title and merge.
			With pTable.Rows.First.Cells(16)
				.Value = Visualization.RightTitle
				.Style.BottomBorderLineType.SetValue(LineType.SingleSolid)
				.Style.BottomBorderWidth.SetValue(CDec(2))
				.Style.BottomBorderColor.SetValue(vSeparatorTextColor)
				.MergeHorizontally = True
				.MergedCellCount = If(Visualization.ShowPL, 13, 7)
				.HorizontallyMergedCellsContentAlignment = HorizontalContentAlignment.Centered
			End With

			' 13. Assign header cell type

			For i As Integer = 0 To Math.Min(pTable.Rows.Count - 1, 2)
				For Each vCell As DataTableCell In pTable.Rows(i).Cells
					vCell.Type = DataTableCellType.DataTopHeader
				Next
			Next

			' 14. Apply body font name, font size, and text color to all body cells

			vFontName = Visualization.BodyFontName
			' CByte throws OverflowException for values outside 0–255.
			vFontSize = CByte(Visualization.BodyFontSize)
			vTextColor = Visualization.BodyTextColor

			For i As Integer = 0 To pTable.Rows.Count - 1
				For Each vCell As DataTableCell In pTable.Rows(i).Cells
					With vCell
						.Style.FontName.SetValue(vFontName)
						.Style.TextColor.SetValue(vTextColor)
						' Row 2 keeps the font size 1 set in step 5.
						If i <> 2 Then
							.Style.FontSize.SetValue(vFontSize)
						End If
					End With
				Next
			Next

			' 15. Apply title font name, font size, and text color to all header cells

			vFontName = Visualization.TitleFontName
			vFontSize = CByte(Visualization.TitleFontSize)
			vTextColor = Visualization.TitleTextColor

			For i As Integer = 0 To pTable.Rows.Count - 1
				For Each vCell As DataTableCell In pTable.Rows(i).Cells
					With vCell
						If .Type = DataTableCellType.DataTopHeader Then
							.Style.FontName.SetValue(vFontName)
							' Column header row 1 keeps the body text color and is made non-bold;
							' only title row 0 gets the title font size.
							If i <> 1 Then
								.Style.TextColor.SetValue(vTextColor)
							Else
								.Style.FontBold.SetValue(False)
							End If
							If i = 0 Then
								.Style.FontSize.SetValue(vFontSize)
							End If
						End If
					End With
				Next
			Next

			' 16. Apply threshold colors to body cells with a numeric value

			For Each vRow As DataTableRow In pTable.GetBodyRows()
				For i As Integer = 0 To vRow.Cells.Count - 1
					With vRow.Cells(i)
						Select Case i
							' Columns 6, 10, 22 and 26 are differences compared in absolute terms,
							' and 8, 12, 24 and 28 are ratios. Both checks run, so when the ranges
							' overlap the upper color wins.
							Case 6, 10, 22, 26
								If Convert.ToDouble(.Value) <= Visualization.LowerDifferenceLimit Then
									.Style.TextColor.SetValue(Visualization.LowerDifferenceColor)
								End If
								If Convert.ToDouble(.Value) >= Visualization.UpperDifferenceLimit Then
									.Style.TextColor.SetValue(Visualization.UpperDifferenceColor)
								End If
							Case 8, 12, 24, 28
								' Ratios are fractions: 0.25 × 100 = 25 is compared against the
								' percentage limits.
								If Convert.ToDouble(.Value) * 100 <= Visualization.LowerPercentageLimit Then
									.Style.TextColor.SetValue(Visualization.LowerPercentageColor)
								End If
								If Convert.ToDouble(.Value) * 100 >= Visualization.UpperPercentageLimit Then
									.Style.TextColor.SetValue(Visualization.UpperPercentageColor)
								End If
						End Select
					End With
				Next
			Next

			If Not Visualization.ShowPL Then

				' 17. Remove PL columns

				pTable.RemoveColumn(28)
				' Columns are removed from the highest index down, so the lower indexes stay
				' valid. This removes the difference-to-second-series groups with their leading
				' separators (25–28, 9–12) and the second-series values with their separators
				' (18–19, 2–3).
				pTable.RemoveColumn(27)
				pTable.RemoveColumn(26)
				pTable.RemoveColumn(25)

				pTable.RemoveColumn(19)
				pTable.RemoveColumn(18)

				pTable.RemoveColumn(12)
				pTable.RemoveColumn(11)
				pTable.RemoveColumn(10)
				pTable.RemoveColumn(9)

				pTable.RemoveColumn(3)
				pTable.RemoveColumn(2)

			End If

		End Sub

#End Region

	End Class

End Namespace
