' Reshapes and styles the table that the straight hypercube extraction produces for a P&L
' visualization. PostProcess runs after the base extractor has filled the table. It rearranges the
' cells for one or two dimensions, drops rows whose left header is empty, and then applies styling
' read from the visualization's layout properties. The two-dimension path pivots the secondary
' dimension into column groups through the nested PnLPivotStructure, which indexes the original
' rows by their pair of dimension values. Both paths record which final columns hold each measure,
' and the conditional coloring step reads that cache, so coloring must run after the reshape.
Imports QuabeTor.Server.Connectors.QlikSense.Extractors.Processors
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Styling
Imports Newtonsoft.Json.Linq
Imports Qlik.Sense.Client.Visualizations

Namespace Connectors.QlikSense.Extractors

	''' <summary>
	''' Reuses the base class's extraction and overrides only the post-processing stage.
	''' </summary>
	Friend Class QlikSensePnLPivotDataTableExtractor

		Inherits QlikSenseGenericObjectStraightDataTableExtractor

		''' <summary>
		''' Maps a zero-based measure index to the zero-based table columns that show that measure
		''' after reshaping; column 0 is the left header in both layouts. The reshape step fills it
		''' and ApplyColorByPerformanceStyles reads it. Entries are added with Dictionary.Add, so a
		''' second PostProcess call on the same instance would throw on the duplicate keys.
		''' </summary>
		Private _CachedColumnIndicesByMeasureIndex As Dictionary(Of Integer, List(Of Integer))

		Private ReadOnly Property CachedColumnIndicesByMeasureIndex() As Dictionary(Of Integer, List(Of Integer))
			Get
				Return _CachedColumnIndicesByMeasureIndex
			End Get
		End Property

		''' <summary>
		''' Passes everything to the base extractor and starts with an empty column cache.
		''' </summary>
		Friend Sub New(ByVal pAppConnector As QlikSenseAppConnector, ByVal pDatasourceObject As DatasourceObject, ByVal pParameters As NamedValueCollection, ByVal pSettings As NamedValueCollection)
			MyBase.New(pAppConnector, pDatasourceObject, pParameters, pSettings)
			_CachedColumnIndicesByMeasureIndex = New Dictionary(Of Integer, List(Of Integer))()

		End Sub

		''' <summary>
		''' Dispatches on the number of dimensions in the hypercube: a one-dimension table keeps its
		''' shape, and a two-dimension table is pivoted. Any other count aborts the extraction with
		''' an exception.
		''' </summary>
		Protected Overrides Sub PostProcess(ByVal pTable As DataTable, ByVal pProcessor As StraightHyperCubeProcessor)

			Dim vDimensionCount As Integer

			vDimensionCount = pProcessor.HyperCube.DimensionInfo.Count()

			Select Case vDimensionCount

				Case 1
					PostProcessSingleDimension(pTable, pProcessor)

					Exit Select

				Case 2
					PostProcessTwoDimensions(pTable, pProcessor)

					Exit Select

				Case Else
					Throw New Exception("P & L visualizations are only supported if they have one or two dimensions.")
			End Select

			' Iterates over a snapshot of the rows so that removing from pTable.Rows does not
			' disturb the enumeration. Rows whose first cell is a left header with no value are
			' dropped; in the two-dimension layout this removes the row built for a null primary
			' value.
			For Each vRow As DataTableRow In pTable.Rows.ToList()
				If vRow.Cells.First().Type = DataTableCellType.DataLeftHeader AndAlso vRow.Cells.First().Value Is Nothing Then
					pTable.Rows.Remove(vRow)
				End If
			Next

			' Styling runs after the cleanup so that row heights and alternating colors apply only
			' to the rows that remain.
			ApplyStyles(pTable, pProcessor)

		End Sub

		''' <summary>
		''' Keeps the table as the base extractor returned it. Every cell becomes plain data, the
		''' first cell of each row becomes the left header, and then the whole first row is retyped
		''' as top header, so the top-left cell ends up as a top header. Rows without cells are
		''' skipped because First() would throw on them. Measure i sits in column i + 1, so three
		''' measures give the cache 0→[1], 1→[2], 2→[3].
		''' </summary>
		Private Sub PostProcessSingleDimension(ByVal pTable As DataTable, ByVal pProcessor As StraightHyperCubeProcessor)

			For Each vRow As DataTableRow In pTable.Rows

				If vRow.Cells.Count = 0 Then
					Continue For
				End If

				For Each vCell As DataTableCell In vRow.Cells
					vCell.Type = DataTableCellType.Data
				Next

				vRow.Cells.First().Type = DataTableCellType.DataLeftHeader
			Next


			For Each vCell As DataTableCell In pTable.Rows.First().Cells
				vCell.Type = DataTableCellType.DataTopHeader
			Next

			For i As Integer = 0 To pProcessor.HyperCube.MeasureInfo.Count() - 1

				CachedColumnIndicesByMeasureIndex.Add(i, New List(Of Integer))
				CachedColumnIndicesByMeasureIndex(i).Add(i + 1)

			Next


		End Sub

		''' <summary>
		''' Pivots a long table whose rows are (primary value, secondary value, measures 1..M) into
		''' a grid. The grid has one row per distinct primary value and, for each distinct secondary
		''' value in order of first appearance, a group of M measure columns. The original first row
		''' is the header row: its first cell is the caption and its cells from index 2 on are
		''' measure names. At least one data row must exist, because vOldRows(1) supplies the left
		''' header style. Example: primary values A and B, secondary values X and Y, and two
		''' measures give 2 header rows, 2 body rows and 1 + 2 × 2 = 5 columns.
		''' </summary>
		Private Sub PostProcessTwoDimensions(ByVal pTable As DataTable, ByVal pProcessor As StraightHyperCubeProcessor)

			Dim vOldStructure As PnLPivotStructure = Nothing
			Dim vRow As DataTableRow = Nothing

			Dim vOldRows As New List(Of DataTableRow)()
			Dim vNumMeasures As Integer = Integer.MinValue


			' The structure must be built before the rows are cleared, because it reads cells
			' straight from pTable and keeps references to its rows.
			vOldStructure = New PnLPivotStructure(pTable, pProcessor)
			vNumMeasures = pProcessor.HyperCube.MeasureInfo.Count()

			' Keeps the original rows reachable after the clear, so header values and styles can
			' be copied from them.
			vOldRows.AddRange(pTable.Rows)

			pTable.Rows.Clear()

			Dim vDimHeaderRow As DataTableRow = pTable.AppendRow()


			' Secondary dimension values row.

			Dim vCell As DataTableCell = vDimHeaderRow.AppendCell()

			vCell.Type = DataTableCellType.DataTopHeader
			vCell.Value = vOldRows.First().Cells.First().Value
			vCell.ValueType = vOldRows.First().Cells.First().ValueType
			vCell.Style = vOldRows.First().Cells.First().Style.GetCopy()

			' The top-left caption spans both header rows; the measure-name row below still starts
			' with its own copy of the caption cell, under the merge.
			vCell.MergeVertically = True
			vCell.MergedCellCount = 2

			' Each secondary value is repeated once per measure. Only the first cell of each group
			' carries the horizontal merge over M cells, so the group renders as one label above
			' its measures.
			For Each vSecDimValue As Object In vOldStructure.GetSecondaryDimensionValues()

				For i As Integer = 0 To vNumMeasures - 1

					Dim vMeasureNameCell As DataTableCell = vDimHeaderRow.AppendCell()
					vMeasureNameCell.Type = DataTableCellType.DataTopHeader
					vMeasureNameCell.Value = vSecDimValue
					vMeasureNameCell.ValueType = DataTableCellValueType.Raw
					vMeasureNameCell.Style = vOldRows.First().Cells.First().Style.GetCopy()

					If i = 0 Then
						vMeasureNameCell.MergeHorizontally = True
						vMeasureNameCell.MergedCellCount = vNumMeasures
					End If
				Next
			Next

			vDimHeaderRow = Nothing

			' Measure names row.

			Dim vMeasNameRow As DataTableRow = pTable.AppendRow()

			vCell = vMeasNameRow.AppendCell()
			vCell.Type = DataTableCellType.DataTopHeader
			vCell.Value = vOldRows.First().Cells.First().Value
			vCell.ValueType = vOldRows.First().Cells.First().ValueType
			vCell.Style = vOldRows.First().Cells.First().Style.GetCopy()

			' Repeats the measure names from the original header row, taken from index 2 onward,
			' under every secondary value. They keep the same order as the measure cells in the
			' body.
			For Each vSecDimValue As Object In vOldStructure.GetSecondaryDimensionValues()

				For i As Integer = 2 To vOldRows.First().Cells.Count - 1

					Dim vDimNameCell As DataTableCell = vMeasNameRow.AppendCell()

					vDimNameCell.Type = DataTableCellType.DataTopHeader
					vDimNameCell.Value = vOldRows.First().Cells.Item(i).Value
					vDimNameCell.ValueType = vOldRows.First().Cells.Item(i).ValueType
					vDimNameCell.Style = vOldRows.First().Cells.Item(i).Style.GetCopy()
				Next
			Next

			vMeasNameRow = Nothing

			' Now populate primary dimension rows.

			For Each vPrimDimValue As Object In vOldStructure.GetPrimaryDimensionValues()

				Dim vNewRow As DataTableRow = pTable.AppendRow()

				vCell = vNewRow.AppendCell()
				vCell.Type = DataTableCellType.DataLeftHeader
				vCell.Value = vPrimDimValue
				vCell.ValueType = DataTableCellValueType.Raw
				' The left header style comes from the first data row of the original table.
				vCell.Style = vOldRows(1).Cells.First().Style.GetCopy()

				For Each vSecDimValue As Object In vOldStructure.GetSecondaryDimensionValues()

					' A primary value need not have a row for every secondary value. Membership is
					' tested against its own list, but the loop runs over the global secondary
					' order, so the column groups stay aligned across rows.
					If vOldStructure.GetSecondaryDimensionValues(vPrimDimValue).Contains(vSecDimValue) Then
						vRow = vOldStructure.GetDataRow(vPrimDimValue, vSecDimValue)

						For i As Integer = 0 To vNumMeasures - 1
							' Takes the M measure cells, at positions 2 onward, from the matching
							' original row.
							vNewRow.Cells.Add(vRow.Cells(i + 2))
						Next

					Else

						' A missing combination is filled with M empty data cells that each get a
						' fresh default style. This keeps every body row at 1 + S × M cells, so
						' the cached column indices stay valid.
						For i As Integer = 0 To vNumMeasures - 1
							vCell = vNewRow.AppendCell()
							vCell.Type = DataTableCellType.Data
							vCell.Value = Nothing
							vCell.ValueType = DataTableCellValueType.Raw
							vCell.Style = New EffectiveDataTableCellStyle()
						Next
					End If

				Next
			Next

			' Now we need to manage the columns.

			pTable.Columns.Clear()

			' Rebuilds the column list to match the new width: one column for the left header plus
			' one per measure per secondary value.
			For l As Integer = 1 To 1 + (vOldStructure.GetSecondaryDimensionValues().Count() * vNumMeasures)
				pTable.Columns.Add(New DataTableColumn(DataTableColumnWidthType.Automatic))
			Next

			For index As Integer = 0 To vNumMeasures - 1

				CachedColumnIndicesByMeasureIndex.Add(index, New List(Of Integer))

				For measureset As Integer = 0 To vOldStructure.GetSecondaryDimensionValues().Count() - 1
					' Measure m in secondary group s lands at column s × M + m + 1. With M = 2 and
					' S = 3, measure 0 maps to [1, 3, 5] and measure 1 maps to [2, 4, 6].
					CachedColumnIndicesByMeasureIndex(index).Add((measureset * vNumMeasures) + index + 1)
				Next
			Next

		End Sub

		''' <summary>
		''' Applies layout in a fixed order: row heights, column widths, vertical centering, white
		''' 2-pixel borders, font family, header styles, then either basic or template body styles,
		''' and finally conditional coloring. Later steps overwrite earlier ones on the same
		''' properties, so coloring by performance wins over the background and text colors set by
		''' the body styles.
		''' </summary>
		Private Sub ApplyStyles(ByVal pTable As DataTable, ByVal pProcessor As StraightHyperCubeProcessor)

			Dim vSize As Integer = Integer.MinValue
			Dim vFontFamily As String = String.Empty
			Dim vTemplateStyleFieldName As String = String.Empty


			' First let's get a few parameters from the QS object.                

			vSize = QlikSenseObject.Layout.Get(Of Short)("columnwidthslider")

			' An empty stylingfield selects the basic body styles, and any other value names the
			' field whose values carry per-row template styles. A Nothing value also compares
			' equal to String.Empty in Visual Basic, so it selects the basic styles too.
			vTemplateStyleFieldName = QlikSenseObject.Layout.Get(Of String)("stylingfield")


			' Now let's apply global styles to the entire table.

			For Each vRow As DataTableRow In pTable.Rows

				If vRow.ContainsOnlyCells(DataTableCellType.Data) Then

					' Allow for exact fitting of the table unto a single page.                

					vRow.HeightType = DataTableRowHeightType.PixelsFromExpression
					' Rows made only of data cells share a height derived from the header row
					' count; with two header rows each gets 72 / 2 = 36 pixels. Rows that contain
					' any header cell get a fixed 27 pixels.
					vRow.HeightExpression = Expression.FromConstant(72 / pTable.GetHeaderRowCount())
				Else
					vRow.HeightType = DataTableRowHeightType.PixelsFromExpression
					vRow.HeightExpression = Expression.FromConstant(27)
				End If

			Next

			For Each vColumn As DataTableColumn In pTable.Columns
				vColumn.SetPixelsFromExpressionWidth(Expression.FromConstant(vSize))
			Next

			' All columns first take the slider width, then the left header column is set to a
			' fixed 230 pixels, overriding that value.
			pTable.Columns.First().SetPixelsFromExpressionWidth(Expression.FromConstant(230))

			For Each vRow As DataTableRow In pTable.Rows
				For Each vCell As DataTableCell In vRow.Cells
					vCell.Style.VerticalContentAlignment.SetValue(VerticalContentAlignment.Middle)
				Next
			Next

			For Each vRow As DataTableRow In pTable.Rows

				For Each vCell As DataTableCell In vRow.Cells

					Dim vStyle As EffectiveDataTableCellStyle = vCell.Style

					vStyle.TopBorderColor.SetValue(System.Drawing.Color.White)
					vStyle.TopBorderLineType.SetValue(LineType.SingleSolid)
					vStyle.TopBorderWidth.SetValue(2)

					vStyle.BottomBorderColor.SetValue(System.Drawing.Color.White)
					vStyle.BottomBorderLineType.SetValue(LineType.SingleSolid)
					vStyle.BottomBorderWidth.SetValue(2)

					vStyle.LeftBorderColor.SetValue(System.Drawing.Color.White)
					vStyle.LeftBorderLineType.SetValue(LineType.SingleSolid)
					vStyle.LeftBorderWidth.SetValue(2)

					vStyle.RightBorderColor.SetValue(System.Drawing.Color.White)
					vStyle.RightBorderLineType.SetValue(LineType.SingleSolid)
					vStyle.RightBorderWidth.SetValue(2)

				Next

			Next

			' Make sure to respect the font family.

			vFontFamily = QlikSenseObject.Layout.Get(Of String)("FontFamily").Split(","c).First()

			' Only the first entry of the layout's comma-separated font list is used, so "Arial,
			' sans-serif" gives "Arial".
			For Each vRow As DataTableRow In pTable.Rows

				For Each vCell As DataTableCell In vRow.Cells
					vCell.Style.FontName.SetValue(vFontFamily)
				Next

			Next

			ApplyHeaderStyles(pTable, pProcessor)

			If vTemplateStyleFieldName = String.Empty Then

				ApplyBasicStyles(pTable, pProcessor)

			Else

				ApplyTemplateStyles(pTable, pProcessor, vTemplateStyleFieldName)

			End If

			' Runs last and depends on the column cache that PostProcess filled.
			ApplyColorByPerformanceStyles(pTable, pProcessor)

		End Sub

		''' <summary>
		''' Styles every header row from the layout. Colors come from the "color" property of the
		''' header color objects, lettersizeheader picks the font sizes, and HeaderAlign picks the
		''' alignment. An unsupported size or alignment aborts the extraction with an exception
		''' instead of falling back to a default.
		''' </summary>
		Private Sub ApplyHeaderStyles(ByVal pTable As DataTable, ByVal pProcessor As StraightHyperCubeProcessor)

			' Then let's get the colors.

			Dim vHeaderTextColor As System.Drawing.Color = System.Drawing.Color.Empty
			Dim vHeaderBgColor As System.Drawing.Color = System.Drawing.Color.Empty

			Dim vHeaderFontSize As Short = Short.MinValue
			Dim vSubHeaderFontSize As Short = Short.MinValue

			Dim vLetterSize As Byte = Nothing
			Dim vHeaderAlignment As HorizontalContentAlignment = HorizontalContentAlignment.Centered
			Dim vAlignment As Byte = Nothing

			vHeaderTextColor = QlikSenseAppConnector.ConvertToColor(QlikSenseObject.Layout.Get(Of JObject)("HeaderTextColorSchema")?("color")?.Value(Of String)())
			vHeaderBgColor = QlikSenseAppConnector.ConvertToColor(QlikSenseObject.Layout.Get(Of JObject)("HeaderColorSchema")?("color")?.Value(Of String)())

			vLetterSize = QlikSenseObject.Layout.Get(Of Short)("lettersizeheader")

			' Setting 1 gives size 10 for header cells and 11 for the first cell of each header
			' row; setting 2 gives 12 and 13.
			Select Case vLetterSize

				Case 1
					vHeaderFontSize = 10
					vSubHeaderFontSize = 11

					Exit Select

				Case 2
					vHeaderFontSize = 12
					vSubHeaderFontSize = 13

					Exit Select

				Case Else
					Throw New Exception("P & L header letter size '" & QlikSenseObject.Layout.Get(Of Short)("lettersize").ToString() & "' is Not supported.")
			End Select

			vAlignment = QlikSenseObject.Layout.Get(Of Byte)("HeaderAlign")

			' The layout encodes alignment as 0 = right, 1 = left, 2 = centered.
			Select Case vAlignment

				Case 1
					vHeaderAlignment = HorizontalContentAlignment.Left

					Exit Select

				Case 2
					vHeaderAlignment = HorizontalContentAlignment.Centered

					Exit Select

				Case 0
					vHeaderAlignment = HorizontalContentAlignment.Right

					Exit Select

				Case Else
					Throw New Exception("P & L header alignment '" & QlikSenseObject.Layout.Get(Of Byte)("HeaderAlign").ToString() & "' is not supported.")
			End Select


			For Each vRow As DataTableRow In pTable.GetHeaderRows()
				For Each vCell As DataTableCell In vRow.Cells

					Dim vStyle As EffectiveDataTableCellStyle = vCell.Style

					vStyle.FontSize.SetValue(CByte(vHeaderFontSize))
					vStyle.TextColor.SetValue(vHeaderTextColor)
					vStyle.BackgroundColor.SetValue(vHeaderBgColor)
					vStyle.BackgroundPattern.SetValue(TexturePattern.Solid)
					vStyle.HorizontalContentAlignment.SetValue(vHeaderAlignment)
				Next

				' Overrides the size just set on the first cell of each header row, so the caption
				' column uses the sub-header size.
				vRow.Cells.First().Style.FontSize.SetValue(CByte(vSubHeaderFontSize))

			Next
		End Sub

		''' <summary>
		''' Styles body rows from layout settings. These give the text color, alternating background
		''' colors, a font size from lettersize (1 → 10, 2 → 11), and a cell alignment from
		''' cellTextAlignment with the same 0/1/2 coding as the header. The first cell of each row
		''' is left aligned whatever the setting.
		''' </summary>
		Private Sub ApplyBasicStyles(ByVal pTable As DataTable, ByVal pProcessor As StraightHyperCubeProcessor)

			Dim vRowCount As Integer = Integer.MinValue

			Dim vCellCount As Integer = Integer.MinValue

			Dim vTextColor As System.Drawing.Color = System.Drawing.Color.Empty

			Dim vFontSize As Integer = Integer.MinValue

			Dim vOddBgColor As System.Drawing.Color = System.Drawing.Color.Empty

			Dim vEvenBgColor As System.Drawing.Color = System.Drawing.Color.Empty

			Dim vLetterSize As Short = Nothing
			Dim vCellAlignment As HorizontalContentAlignment = HorizontalContentAlignment.Right
			Dim vFont As Byte = Nothing


			' Then let's get the colors.

			vTextColor = System.Drawing.Color.FromName(QlikSenseObject.Layout.Get(Of String)("BodyTextColorSchema"))

			' Unlike the background colors, the body text color is read as a plain string and
			' resolved by name with Color.FromName rather than through ConvertToColor.
			vOddBgColor = QlikSenseAppConnector.ConvertToColor(QlikSenseObject.Layout.Get(Of JObject)("rowOddBGColor")?("color")?.Value(Of String)())

			vEvenBgColor = QlikSenseAppConnector.ConvertToColor(QlikSenseObject.Layout.Get(Of JObject)("rowEvenBGColor")?("color")?.Value(Of String)())

			vLetterSize = QlikSenseObject.Layout.Get(Of Short)("lettersize")

			Select Case vLetterSize

				Case 1
					vFontSize = 10

					Exit Select

				Case 2
					vFontSize = 11

					Exit Select

				Case Else
					Throw New Exception("P & L header letter size '" & QlikSenseObject.Layout.Get(Of Short)("lettersize").ToString() & "' is Not supported.")
			End Select

			vFont = QlikSenseObject.Layout.Get(Of Byte)("cellTextAlignment")

			Select Case vFont

				Case 1
					vCellAlignment = HorizontalContentAlignment.Left

					Exit Select

				Case 2
					vCellAlignment = HorizontalContentAlignment.Centered

					Exit Select

				Case 0
					vCellAlignment = HorizontalContentAlignment.Right

					Exit Select

				Case Else
					Throw New Exception("P & L cell alignment '" & QlikSenseObject.Layout.Get(Of Byte)("cellTextAlignment").ToString() & "' is not supported.")
			End Select

			vRowCount = 0

			For Each vRow As DataTableRow In pTable.GetBodyRows()

				vCellCount = 0

				For Each vCell As DataTableCell In vRow.Cells

					Dim vStyle As EffectiveDataTableCellStyle = vCell.Style
					vStyle.FontSize.SetValue(CByte(vFontSize))
					vStyle.TextColor.SetValue(vTextColor)
					vStyle.BackgroundPattern.SetValue(TexturePattern.Solid)

					' Alternation starts with the odd color. For the first body row (vRowCount =
					' 0) the expression is -1 Mod 2 = -1, so the odd color is used; the second row
					' gives 0 and the even color, and so on.
					If (vRowCount - 1) Mod 2 = 0 Then
						vCell.Style.BackgroundColor.SetValue(vEvenBgColor)
					Else
						vCell.Style.BackgroundColor.SetValue(vOddBgColor)
					End If

					If vCellCount = 0 Then
						vCell.Style.HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Left)
					Else
						vCell.Style.HorizontalContentAlignment.SetValue(vCellAlignment)
					End If

					vCellCount += 1
				Next

				vRowCount += 1
			Next

		End Sub

		''' <summary>
		''' Resets every body cell to a baseline of black on white, size 11, not bold or italic, and
		''' aligns numeric values right except in the first column. It then overlays per-row styles
		''' defined by the values of the named field. Each value is a semicolon-separated list: the
		''' first part is the row name matched against a row's first cell, and the later parts are
		''' positional style tags.
		''' </summary>
		Private Sub ApplyTemplateStyles(ByVal pTable As DataTable, ByVal pProcessor As StraightHyperCubeProcessor, ByVal pTemplateStyleFieldName As String)

			Dim vCellCount As Integer = Integer.MinValue
			Dim vStyleParts() As String = Nothing
			Dim vColor As String = String.Empty
			Dim vKey As String = String.Empty

			Dim vStylesByRowName As New Dictionary(Of String, String())()


			' First let's cache the special style list for the accounts.

			For Each vItem As Object In AppConnector.GetFieldValues(pTemplateStyleFieldName, DatasourceFieldValueSelector.All)

				' The first value seen for a row name wins, and later values with the same name
				' are ignored. Row names are matched with the dictionary's default, case-sensitive
				' comparison, while the tags are compared in lower case.
				vKey = vItem.ToString().Split(";"c).First()

				If Not vStylesByRowName.ContainsKey(vKey) Then
					vStylesByRowName.Add(vKey, vItem.ToString().Split(";"c))
				End If
			Next

			' Below we process the entire table.

			For Each vRow As DataTableRow In pTable.GetBodyRows()

				vCellCount = 0

				For Each vCell As DataTableCell In vRow.Cells

					Dim vStyle As EffectiveDataTableCellStyle = vCell.Style
					vStyle.TextColor.SetValue(System.Drawing.Color.Black)
					vStyle.FontSize.SetValue(11)
					vStyle.FontBold.SetValue(False)
					vStyle.FontItalic.SetValue(False)
					vStyle.BackgroundColor.SetValue(System.Drawing.Color.White)
					vStyle.BackgroundPattern.SetValue(TexturePattern.Solid)

					If vCellCount <> 0 AndAlso vCell.Value IsNot Nothing AndAlso TypeSupporter.IsOfNumericType(vCell.Value) Then
						vStyle.HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Right)
					Else
						vStyle.HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Left)
					End If

					vCellCount += 1
				Next
			Next


			' Finally let's apply the special template styles.

			For Each vRow As DataTableRow In pTable.GetBodyRows

				' Rows are matched by the text of their first cell; rows with a null first cell or
				' no entry keep the baseline.
				If vRow.Cells.First().Value IsNot Nothing AndAlso vStylesByRowName.ContainsKey(vRow.Cells.First().Value.ToString()) Then

					vStyleParts = vStylesByRowName(vRow.Cells.First().Value.ToString())

					For Each vCell As DataTableCell In vRow.Cells

						' Tag positions are 1 bold, 2 background color, 3 italic, 4 text color, 5
						' centering, 6 size and 7 comment. For example, "Net
						' Income;<bold>;;<italic>" makes the row bold and italic and leaves the
						' background alone because part 2 is empty. A shorter list stops applying
						' tags where it ends.
						If vStyleParts.Count >= 2 AndAlso vStyleParts(1).ToLower() = "<bold>" Then

							vCell.Style.FontBold.SetValue(True)
						End If

						If vStyleParts.Count >= 3 AndAlso vStyleParts(2) <> String.Empty Then

							' Color parts may be wrapped in angle brackets, which are stripped
							' before the text goes to ConvertToColor.
							vColor = vStyleParts(2).Trim()

							If vColor.StartsWith("<") Then
								vColor = vColor.Substring(1)
							End If

							If vColor.EndsWith(">") Then
								vColor = vColor.Substring(0, vColor.Length - 1)
							End If

							vCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
							vCell.Style.BackgroundColor.SetValue(QlikSenseAppConnector.ConvertToColor(vColor))

						End If

						If vStyleParts.Count >= 4 AndAlso (vStyleParts(3).ToLower() = "<italic>" OrElse vStyleParts(3).ToLower() = "<oblique>") Then

							vCell.Style.FontItalic.SetValue(True)
						End If

						If vStyleParts.Count >= 5 AndAlso vStyleParts(4) <> String.Empty Then

							vColor = vStyleParts(4).Trim()
							If vColor.StartsWith("<") Then
								vColor = vColor.Substring(1)
							End If
							If vColor.EndsWith(">") Then
								vColor = vColor.Substring(0, vColor.Length - 1)
							End If
							vCell.Style.TextColor.SetValue(QlikSenseAppConnector.ConvertToColor(vColor))
						End If

						' Centering applies only to the left header cell, so the values in the row
						' keep their alignment.
						If vStyleParts.Count >= 6 AndAlso vStyleParts(5).ToLower() = "<center>" AndAlso vCell.Type = DataTableCellType.DataLeftHeader Then

							vCell.Style.HorizontalContentAlignment.SetValue(HorizontalContentAlignment.Centered)
						End If

						If vStyleParts.Count >= 7 Then
							' An unknown size tag leaves the baseline size of 11.
							Select Case vStyleParts(6).ToLower()

								Case "<small>"
									vCell.Style.FontSize.SetValue(10)

									Exit Select

								Case "<medium>"
									vCell.Style.FontSize.SetValue(11)

									Exit Select

								Case "<large>"
									vCell.Style.FontSize.SetValue(12)

									Exit Select

							End Select
						End If

						' The comment tag blanks raw numeric data cells equal to zero, so the row
						' shows only its label and non-zero values. Header cells and cells with
						' another value type are left alone.
						If vStyleParts.Count >= 8 AndAlso vStyleParts(7).ToLower() = "<comment>" AndAlso vCell.Type = DataTableCellType.Data AndAlso vCell.ValueType = DataTableCellValueType.Raw AndAlso TypeSupporter.IsOfNumericType(vCell.Value) AndAlso CDec(vCell.Value) = 0 Then

							vCell.Value = String.Empty
							vCell.ValueType = DataTableCellValueType.Raw
						End If
					Next

				End If

			Next
		End Sub

		''' <summary>
		''' Colors selected body cells by comparing their numeric value with two thresholds from the
		''' conditionalcoloring layout object, and does nothing unless its enabled flag is set. Rows
		''' are chosen by account name and columns by measure, through the cached indices. Values
		''' below the poor threshold get the poor colors, values at or above the fair threshold get
		''' the good colors, and anything between gets the fair colors. With thresholds 0 and 100,
		''' -5 is poor, 50 is fair and 100 is good.
		''' </summary>
		Private Sub ApplyColorByPerformanceStyles(ByVal pTable As DataTable, ByVal pProcessor As StraightHyperCubeProcessor)

			Dim vPoorThreshold As Decimal = -1
			Dim vPoorTextColor As System.Drawing.Color = System.Drawing.Color.Empty
			Dim vPoorBgColor As System.Drawing.Color = System.Drawing.Color.Empty
			Dim vFairThreshold As Decimal = -1
			Dim vFairTextColor As System.Drawing.Color = System.Drawing.Color.Empty
			Dim vFairBgColor As System.Drawing.Color = System.Drawing.Color.Empty
			Dim vGoodTextColor As System.Drawing.Color = System.Drawing.Color.Empty
			Dim vGoodBgColor As System.Drawing.Color = System.Drawing.Color.Empty
			Dim vAccountNames As New List(Of String)()
			Dim vRowsToColor As New List(Of DataTableRow)()
			Dim vColumnsToColor As New List(Of Integer)()


			' Let's first load the color settings from the QS backend. This config is stored on the object layout.

			If QlikSenseObject.Layout.Get(Of JObject)("conditionalcoloring")?.Value(Of Boolean)("enabled") Then

				vPoorThreshold = QlikSenseObject.Layout.Get(Of JObject)("conditionalcoloring")?.Value(Of Decimal)("threshold_poor")
				vPoorTextColor = QlikSenseAppConnector.ConvertToColor(QlikSenseObject.Layout.Get(Of JObject)("conditionalcoloring")?.Value(Of JObject)("textcolor_poor")?.Value(Of String)("color"))
				vPoorBgColor = QlikSenseAppConnector.ConvertToColor(QlikSenseObject.Layout.Get(Of JObject)("conditionalcoloring")?.Value(Of JObject)("color_poor")?.Value(Of String)("color"))
				vFairThreshold = QlikSenseObject.Layout.Get(Of JObject)("conditionalcoloring")?.Value(Of Decimal)("threshold_fair")
				vFairTextColor = QlikSenseAppConnector.ConvertToColor(QlikSenseObject.Layout.Get(Of JObject)("conditionalcoloring")?.Value(Of JObject)("textcolor_fair")?.Value(Of String)("color"))
				vFairBgColor = QlikSenseAppConnector.ConvertToColor(QlikSenseObject.Layout.Get(Of JObject)("conditionalcoloring")?.Value(Of JObject)("color_fair")?.Value(Of String)("color"))
				vGoodTextColor = QlikSenseAppConnector.ConvertToColor(QlikSenseObject.Layout.Get(Of JObject)("conditionalcoloring")?.Value(Of JObject)("textcolor_good")?.Value(Of String)("color"))
				vGoodBgColor = QlikSenseAppConnector.ConvertToColor(QlikSenseObject.Layout.Get(Of JObject)("conditionalcoloring")?.Value(Of JObject)("color_good")?.Value(Of String)("color"))

				If QlikSenseObject.Layout.Get(Of JObject)("conditionalcoloring")?.Value(Of Boolean)("colorall") Then

					' With colorall set, every body row with a non-null first cell qualifies under
					' its own name.
					For Each vCell As DataTableCell In (From r In pTable.GetBodyRows() Select r.Cells(0))

						If vCell.Value IsNot Nothing Then

							vAccountNames.Add(vCell.Value.ToString())

							vCell = Nothing
						End If
					Next

				Else

					' Otherwise the names come from the rowname property of each entry in the rows
					' array.
					For Each vItem As JToken In CType(QlikSenseObject.Layout.Get(Of JObject)("conditionalcoloring")?.Value(Of JArray)("rows")?.Children(), IEnumerable(Of JToken))

						vAccountNames.Add(vItem.Value(Of String)("rowname"))
					Next
				End If


				' Now we can cache the rows that will need to be colored.

				For Each vRow As DataTableRow In pTable.GetBodyRows()

					Dim vCell As DataTableCell = vRow.Cells(0)

					' Rows are selected by an exact text match of their first cell against the
					' collected names.
					If vCell.Value IsNot Nothing AndAlso vAccountNames.Contains(vCell.Value.ToString()) Then

						vRowsToColor.Add(vRow)

						vCell = Nothing
					End If
				Next

				' We also need to collect the indices of the columns to be colored.

				If QlikSenseObject.Layout.Get(Of JObject)("conditionalcoloring")?.Value(Of Boolean)("colorallmeasures") Then

					' Every measure index from 0 to the measure count minus one has a cache entry,
					' because both reshape paths add one per measure.
					For r = 0 To pProcessor.HyperCube.MeasureInfo.Count() - 1
						vColumnsToColor.AddRange(CachedColumnIndicesByMeasureIndex(r))
					Next

				Else

					' The measures setting is a comma-separated list of measure indices, and each
					' part is converted implicitly to the Integer dictionary key. "0,2" colors the
					' columns of measures 0 and 2, while a part that is not a number or not a
					' cached index throws.
					For Each vMeasIndex As String In QlikSenseObject.Layout.Get(Of JObject)("conditionalcoloring")?.Value(Of String)("measures").Split(",")

						vColumnsToColor.AddRange(CachedColumnIndicesByMeasureIndex(vMeasIndex))
					Next
				End If

				' Now we can compare the cached cells with the configured ranges and apply the corresponding styling.

				For Each vRow As DataTableRow In vRowsToColor
					For Each vColIndex As Integer In vColumnsToColor

						Dim vCell As DataTableCell = vRow.Cells(vColIndex)

						' Null and non-numeric cells keep their style, including zero cells that
						' the template comment tag turned into empty strings.
						If vCell.Value IsNot Nothing AndAlso TypeSupporter.IsOfNumericType(vCell.Value) Then

							If CDec(vCell.Value) < vPoorThreshold Then

								vCell.Style.TextColor.SetValue(vPoorTextColor)
								vCell.Style.BackgroundColor.SetValue(vPoorBgColor)
								vCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)

							ElseIf CDec(vCell.Value) >= vFairThreshold Then

								vCell.Style.TextColor.SetValue(vGoodTextColor)
								vCell.Style.BackgroundColor.SetValue(vGoodBgColor)
								vCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)

							Else

								vCell.Style.TextColor.SetValue(vFairTextColor)
								vCell.Style.BackgroundColor.SetValue(vFairBgColor)
								vCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
							End If
						End If
					Next
				Next

			End If

		End Sub

		''' <summary>
		''' Indexes the original two-dimension rows. Each data row is recorded twice, as a dimension
		''' pair and as a pair together with its row, both in table order. Lookups are linear scans,
		''' and distinct values come back in order of first appearance.
		''' </summary>
		Private Class PnLPivotStructure

			Private _DimensionCombinations As New List(Of QlikSensePnLPivotDataTableDimensionCombination)()

			Friend ReadOnly Property DimensionCombinations() As List(Of QlikSensePnLPivotDataTableDimensionCombination)
				Get
					Return _DimensionCombinations
				End Get
			End Property

			Private _Rows As New List(Of QlikSensePnLPivotDataTableRow)()

			Private ReadOnly Property Rows() As List(Of QlikSensePnLPivotDataTableRow)
				Get
					Return _Rows
				End Get
			End Property

			Friend Sub New(ByVal pTable As DataTable, ByVal pProcessor As StraightHyperCubeProcessor)

				Dim vPrimDimValue As Object = Nothing
				Dim vSecDimValue As Object = Nothing

				' Starts at 1 because row 0 of the incoming table is its header row; cell 0 holds
				' the primary dimension value and cell 1 the secondary one.
				For vRowIndex As Integer = 1 To pTable.Rows.Count() - 1

					vPrimDimValue = pTable.Rows(vRowIndex).Cells(0).Value
					vSecDimValue = pTable.Rows(vRowIndex).Cells(1).Value

					DimensionCombinations.Add(New QlikSensePnLPivotDataTableDimensionCombination(vPrimDimValue, vSecDimValue))
					Rows.Add(New QlikSensePnLPivotDataTableRow(vPrimDimValue, vSecDimValue, pTable.Rows(vRowIndex)))
				Next
			End Sub

			''' <summary>
			''' Returns primary values in order of first appearance, so rows (A,X), (B,X), (A,Y)
			''' give A, B. Duplicates are removed with List.Contains, which uses default object
			''' equality.
			''' </summary>
			Friend Function GetPrimaryDimensionValues() As IEnumerable(Of Object)

				Dim vResult As New List(Of Object)()

				For Each vDimCombination In DimensionCombinations
					If Not vResult.Contains(vDimCombination.PrimaryDimensionValue) Then vResult.Add(vDimCombination.PrimaryDimensionValue)
				Next

				Return vResult
			End Function

			''' <summary>
			''' Uses the same scan for the secondary dimension; the example rows give X, Y, which
			''' sets the order of the column groups.
			''' </summary>
			Friend Function GetSecondaryDimensionValues() As IEnumerable(Of Object)

				Dim vResult As New List(Of Object)()

				For Each vDimCombination In DimensionCombinations
					If Not vResult.Contains(vDimCombination.SecondaryDimensionValue) Then vResult.Add(vDimCombination.SecondaryDimensionValue)
				Next

				Return vResult
			End Function

			''' <summary>
			''' Lists the secondary values paired with one primary value, compared with
			''' DataSupporter.AreEqual and kept with duplicates; for A in the example it gives X, Y.
			''' </summary>
			Friend Function GetSecondaryDimensionValues(ByVal pPrimaryDimensionValue As Object) As IEnumerable(Of Object)

				Dim vResult As New List(Of Object)()

				For Each vDimCombination In DimensionCombinations

					If DataSupporter.AreEqual(pPrimaryDimensionValue, vDimCombination.PrimaryDimensionValue) Then vResult.Add(vDimCombination.SecondaryDimensionValue)

				Next

				Return vResult
			End Function

			''' <summary>
			''' Returns the first original row whose pair matches both values, or Nothing when the
			''' pair does not occur; the pivot checks membership before calling.
			''' </summary>
			Friend Function GetDataRow(ByVal pPrimaryDimensionValue As Object, ByVal pSecondaryDimensionValue As Object) As DataTableRow

				For Each vRow In Rows
					If DataSupporter.AreEqual(vRow.Dimensions.PrimaryDimensionValue, pPrimaryDimensionValue) AndAlso DataSupporter.AreEqual(vRow.Dimensions.SecondaryDimensionValue, pSecondaryDimensionValue) Then Return vRow.Row
				Next

				Return Nothing
			End Function

			''' <summary>
			''' A pair of primary and secondary dimension values, read-only after construction.
			''' </summary>
			Friend Class QlikSensePnLPivotDataTableDimensionCombination

				Private _PrimaryDimensionValue As Object = Nothing

				Friend ReadOnly Property PrimaryDimensionValue() As Object
					Get
						Return _PrimaryDimensionValue
					End Get
				End Property

				Private _SecondaryDimensionValue As Object = Nothing

				Friend ReadOnly Property SecondaryDimensionValue() As Object

					Get
						Return _SecondaryDimensionValue
					End Get

				End Property

				Friend Sub New(ByVal pPrimaryDimensionValue As Object, ByVal pSecondaryDimensionValue As Object)
					_PrimaryDimensionValue = pPrimaryDimensionValue
					_SecondaryDimensionValue = pSecondaryDimensionValue
				End Sub

			End Class

			''' <summary>
			''' Links a dimension pair to the original table row it came from, so GetDataRow can
			''' return that row.
			''' </summary>
			Private Class QlikSensePnLPivotDataTableRow

				Private _Dimensions As QlikSensePnLPivotDataTableDimensionCombination = Nothing

				Friend ReadOnly Property Dimensions() As QlikSensePnLPivotDataTableDimensionCombination
					Get
						Return _Dimensions
					End Get
				End Property

				Private _Row As DataTableRow = Nothing

				Friend ReadOnly Property Row() As DataTableRow
					Get
						Return _Row
					End Get
				End Property

				Friend Sub New(ByVal pPrimaryDimensionValue As Object, ByVal pSecondaryDimensionValue As Object, ByVal pRow As DataTableRow)

					_Dimensions = New QlikSensePnLPivotDataTableDimensionCombination(pPrimaryDimensionValue, pSecondaryDimensionValue)
					_Row = pRow
				End Sub
			End Class
		End Class
	End Class
End Namespace
