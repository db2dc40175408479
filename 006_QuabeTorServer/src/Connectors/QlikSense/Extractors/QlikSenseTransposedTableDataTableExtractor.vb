' Applies Qlik Sense transposed-table styling on top of the shared extraction in the base
' extractor. ExtractDataTableCellStyle sets per-cell alignment during extraction.
' PostProcessExtraction transposes the table and marks the first row as the header and the other
' first-column cells as data. ApplyStyles keys its header and data passes on those cell types, so
' it has to run after it. Rows after the first are matched in order with the hypercube's measures,
' and later passes overwrite earlier ones on the same style property.
Imports QuabeTor.Server.Connectors.[Shared]
Imports System.Drawing
Imports QuabeTor.Server.Styling
Imports QuabeTor.Server.Persistency.Entities

Namespace Connectors.QlikSense.Extractors
	Friend Class QlikSenseTransposedTableDataTableExtractor
		Inherits QlikSenseDataTableExtractor

		''' <summary>
		''' Exposes the base visualization as the transposed-table model. CType throws an
		''' InvalidCastException for any other visualization type, so this extractor only works with
		''' transposed tables.
		''' </summary>
		Private ReadOnly Property Visualization As Model.QsTransposedTable
			Get
				Return CType(MyBase.Visualization, Model.QsTransposedTable)
			End Get
		End Property

		Friend Sub New(pAppConnector As QsAppConnector, pDatasourceObject As DatasourceObject, pVisualization As Model.QsVisualization, pParameters As Data.NamedValueCollection, pSettings As Data.NamedValueCollection)
			MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pParameters, pSettings)
		End Sub

		''' <summary>
		''' Runs after the base cell styling and replaces only the horizontal alignment. Raw numeric
		''' and Date values go right; everything else goes left, including null values and non-raw
		''' value types. For example, raw 42 aligns right and raw text aligns left.
		''' </summary>
		Protected Overrides Sub ExtractDataTableCellStyle(pCell As Data.DataTableCell, pQsCell As Model.QsDataTableCell, pQsRow As Model.QsDataTableRow)
			MyBase.ExtractDataTableCellStyle(pCell, pQsCell, pQsRow)
			Dim vCellStyle = pCell.Style
			If (pCell.Value IsNot Nothing) AndAlso (pCell.ValueType = Data.DataTableCellValueType.Raw) Then
				If (Data.TypeSupporter.IsOfNumericType(pCell.Value)) OrElse (TypeOf pCell.Value Is Date) Then
					vCellStyle.HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Right)
				Else
					vCellStyle.HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Left)
				End If
			Else
				vCellStyle.HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Left)
			End If
		End Sub

		Protected Overrides Sub PostProcessExtraction(pTable As Data.DataTable)
			MyBase.PostProcessExtraction(pTable)
			' After transposing, every cell of the new first row is marked as top header, the type
			' that ApplyStyles uses to find header cells.
			pTable.Transpose()
			For Each vCell In pTable.Rows.First.Cells
				vCell.Type = Data.DataTableCellType.DataTopHeader
			Next
			' The first cell of every other row is forced to Data, so the first column gets data
			' styling such as value colors rather than header styling. The first row's first cell
			' keeps its header type, and rows without cells are skipped.
			For Each vRow In pTable.Rows
				If vRow.Cells.Count <> 0 Then
					Dim vFirstCell = vRow.Cells.First
					If vFirstCell.Type <> Data.DataTableCellType.DataTopHeader Then
						vFirstCell.Type = Data.DataTableCellType.Data
					End If
					vFirstCell = Nothing
				End If

			Next
		End Sub

		''' <summary>
		''' Each pass below covers the whole table, and later passes win. For example, empty rows
		''' end with font size 5 and 16 pixels even though earlier passes set 11 and 20.
		''' </summary>
		Protected Overrides Sub ApplyStyles(pTable As Data.DataTable)
			' Aplica a fonte padrão para todas as células
			For Each vRow In pTable.Rows
				For Each vCell In vRow.Cells
					vCell.Style.FontSize.SetValue(11)
				Next
			Next

			' Aplica o alinhamento vertical (centralizado) para todas as células
			For Each vRow In pTable.Rows
				For Each vCell In vRow.Cells
					vCell.Style.VerticalContentAlignment.SetValue(Data.VerticalContentAlignment.Middle)
				Next
			Next

			Dim vBorderColor As Color = Color.Empty
			Dim vFontFamily As String = String.Empty
			Dim vShowBold As Boolean = False
			Dim vShowItalic As Boolean = False
			Dim vIsEmpty As Boolean = False

			' When borders are enabled, all four sides get a 1-pixel solid light gray line (RGB
			' 192,192,192). Otherwise every side is set to no line.
			If Visualization.ShowTableBorders Then
				For Each vRow In pTable.Rows
					For Each vCell In vRow.Cells
						With vCell.Style
							.TopBorderLineType.SetValue(Data.LineType.SingleSolid)
							.TopBorderWidth.SetValue(1)
							.TopBorderColor.SetValue(Color.FromArgb(192, 192, 192))
							.BottomBorderLineType.SetValue(Data.LineType.SingleSolid)
							.BottomBorderWidth.SetValue(1)
							.BottomBorderColor.SetValue(Color.FromArgb(192, 192, 192))
							.LeftBorderLineType.SetValue(Data.LineType.SingleSolid)
							.LeftBorderWidth.SetValue(1)
							.LeftBorderColor.SetValue(Color.FromArgb(192, 192, 192))
							.RightBorderLineType.SetValue(Data.LineType.SingleSolid)
							.RightBorderWidth.SetValue(1)
							.RightBorderColor.SetValue(Color.FromArgb(192, 192, 192))
						End With
					Next
				Next
			Else
				For Each vRow In pTable.Rows
					For Each vCell In vRow.Cells
						With vCell.Style
							.TopBorderLineType.SetValue(Data.LineType.None)
							.BottomBorderLineType.SetValue(Data.LineType.None)
							.LeftBorderLineType.SetValue(Data.LineType.None)
							.RightBorderLineType.SetValue(Data.LineType.None)
						End With
					Next
				Next
			End If

			Dim vTextColor = Visualization.HeaderTextColor

			For Each vRow In pTable.Rows
				For Each vCell In vRow.Cells
					If vCell.Type = Data.DataTableCellType.DataTopHeader Then
						vCell.Style.TextColor.SetValue(vTextColor)
					End If
				Next
			Next

			' Coloca uma gordura no cabeçalho
			With pTable.Rows.First
				' The header row gets a fixed height of 38 pixels from a constant expression. Data
				' rows get 20 further down, and empty rows 16.
				.HeightType = Data.DataTableRowHeightType.PixelsFromExpression
				.HeightExpression = Expression.FromConstant(CType(38, Int16))
			End With

			' Header cells get 10 top and 11 bottom padding; all other cells get 2 and 2.
			For Each vRow In pTable.Rows
				For Each vCell In vRow.Cells
					Select Case vCell.Type
						Case Data.DataTableCellType.DataTopHeader
							vCell.Style.TopPadding.SetValue(10)
							vCell.Style.BottomPadding.SetValue(11)

						Case Else
							vCell.Style.TopPadding.SetValue(2)
							vCell.Style.BottomPadding.SetValue(2)

					End Select
				Next
			Next

			Dim vBackgroundColor = Visualization.HeaderBackgroundColor

			For Each vRow In pTable.Rows
				For Each vCell In vRow.Cells
					If vCell.Type = Data.DataTableCellType.DataTopHeader Then
						vCell.Style.BackgroundColor.SetValue(vBackgroundColor)
						vCell.Style.BackgroundPattern.SetValue(Data.TexturePattern.Solid)
					End If
				Next
			Next

			' Seta o cabeçalho da primeira coluna

			With pTable.Rows.First.Cells.First
				' Whatever transposition left in the top-left cell is replaced by the configured
				' first-column caption. This cell is bold and left aligned, while the remaining
				' header cells are centered.
				.Value = Visualization.FirstColumnHeader
				.ValueType = Data.DataTableCellValueType.Raw
				.Style.FontBold.SetValue(True)
				.Style.HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Left)
			End With

			' Injeta negrito e centraliza o texto no cabeçalho
			With pTable.Rows.First
				' The loop starts at 1 so the top-left caption keeps its left alignment.
				For vColumnIndex As Integer = 1 To .Cells.Count - 1
					With .Cells(vColumnIndex)
						.Style.FontBold.SetValue(True)
						.Style.HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Centered)
					End With
				Next
			End With

			' Alinha à esquerda a primeira coluna
			For Each vRow In pTable.Rows
				' The header cell in the first column keeps the alignment set above. Every other
				' first-column cell is left aligned, replacing the right alignment that numbers
				' got in ExtractDataTableCellStyle.
				With vRow.Cells.First

					Select Case .Type
						Case Data.DataTableCellType.DataTopHeader
						Case Else
							.Style.HorizontalContentAlignment.SetValue(Data.HorizontalContentAlignment.Left)
					End Select

				End With
			Next

			' Coloca o indentlevel, o estilo negrito, itálico e cor de fundo dos indicadores.
			For vRowIndex As Integer = 1 To pTable.Rows.Count - 1
				With pTable.Rows(vRowIndex)

					' Row i pairs with measure i - 1 because row 0 is the header. For example, row
					' 3 takes its indent, bold, italic and background from measure 2.
					.Cells.First.IndentLevel = Model.QsTransposedTableMeasure.FromMeasure(Visualization.HyperCube.Measures(vRowIndex - 1)).IndentLevel

					vShowBold = Model.QsTransposedTableMeasure.FromMeasure(Visualization.HyperCube.Measures(vRowIndex - 1)).ShowBold
					vShowItalic = Model.QsTransposedTableMeasure.FromMeasure(Visualization.HyperCube.Measures(vRowIndex - 1)).ShowItalic
					vBackgroundColor = Model.QsTransposedTableMeasure.FromMeasure(Visualization.HyperCube.Measures(vRowIndex - 1)).BackgroundColor

					' The measure's bold, italic and solid background apply to every cell in its
					' row, including the first column.
					For Each vCell In .Cells
						With vCell.Style
							.FontBold.SetValue(vShowBold)
							.FontItalic.SetValue(vShowItalic)
							.BackgroundPattern.SetValue(Data.TexturePattern.Solid)
							.BackgroundColor.SetValue(vBackgroundColor)
						End With
					Next

				End With
			Next

			' Define o tamanho das linhas de dados.
			For vRowIndex As Integer = 1 To pTable.Rows.Count - 1
				With pTable.Rows(vRowIndex)
					.HeightType = Data.DataTableRowHeightType.PixelsFromExpression
					.HeightExpression = Expression.FromConstant(CType(20, Int16))
				End With
			Next

			' Identifica as linhas vazias
			For vRowIndex As Integer = 1 To pTable.Rows.Count - 1
				With pTable.Rows(vRowIndex)

					' A row counts as empty unless some raw cell has a non-null value whose
					' display text is not blank after trimming. A row of only nulls or spaces is
					' shrunk to 16 pixels with font size 5.
					vIsEmpty = True
					For Each vCell In .Cells
						If vCell.ValueType = Data.DataTableCellValueType.Raw _
						 AndAlso vCell.Value IsNot Nothing AndAlso vCell.GetDisplayValue().Trim() <> String.Empty Then

							vIsEmpty = False
							Exit For

						End If
					Next

					If vIsEmpty Then

						.HeightType = Data.DataTableRowHeightType.PixelsFromExpression
						.HeightExpression = Expression.FromConstant(CType(16, Int16))

						For Each vCell In .Cells
							vCell.Style.FontSize.SetValue(5)
						Next

					End If

				End With
			Next

			' Coloca o estilo Positive e Negative values colors
			vTextColor = Visualization.PositiveValueColor
			For Each vRow In pTable.Rows
				For Each vCell In vRow.Cells
					' The positive color goes to raw, non-null Data cells that are non-numeric or
					' numeric and zero or above. This includes the first-column cells typed Data
					' in PostProcessExtraction. For example, text and 0 take the positive color,
					' while -3.5 is left to the negative pass below; the two conditions never
					' overlap.
					If vCell.Type = Data.DataTableCellType.Data _
					 AndAlso vCell.ValueType = Data.DataTableCellValueType.Raw _
					 AndAlso vCell.Value IsNot Nothing _
					 AndAlso (Not Data.TypeSupporter.IsOfNumericType(vCell.Value) OrElse Convert.ChangeType(vCell.Value, GetType(Decimal)) >= 0) Then
						vCell.Style.TextColor.SetValue(vTextColor)
					End If
				Next
			Next

			vTextColor = Visualization.NegativeValueColor
			For Each vRow In pTable.Rows
				For Each vCell In vRow.Cells
					' Only numeric raw Data values below zero qualify here, so each cell gets at
					' most one of the two value colors.
					If vCell.Type = Data.DataTableCellType.Data _
					 AndAlso vCell.ValueType = Data.DataTableCellValueType.Raw _
					 AndAlso vCell.Value IsNot Nothing _
					 AndAlso Data.TypeSupporter.IsOfNumericType(vCell.Value) _
					 AndAlso Convert.ChangeType(vCell.Value, GetType(Decimal)) < 0 Then
						vCell.Style.TextColor.SetValue(vTextColor)
					End If
				Next
			Next

			' Exactly one of these four blocks runs, chosen by FormatAllValues and HideDecimals.
			' Only numeric raw data cells of measures with UsesAutoFormat are touched. For
			' example, 1234.56 shows as 1234.56, 1,234.56, 1235 or 1,235.
			If Not Visualization.FormatAllValues AndAlso Not Visualization.HideDecimals Then
				' Ajusta o formato numérico dos valores de métricas
				For vRowIndex As Integer = 1 To pTable.Rows.Count - 1
					' Rows are tied to measures through the same offset used for the indent. A
					' measure without auto format keeps whatever format its cells already had.
					If Model.QsTransposedTableMeasure.FromMeasure(Visualization.HyperCube.Measures(vRowIndex - 1)).UsesAutoFormat Then
						For Each vCell In pTable.Rows(vRowIndex).Cells
							If vCell.Type = Data.DataTableCellType.Data _
							 AndAlso vCell.ValueType = Data.DataTableCellValueType.Raw _
							 AndAlso vCell.Value IsNot Nothing _
							 AndAlso Data.TypeSupporter.IsOfNumericType(vCell.Value) Then
								vCell.Style.Format.SetValue("0.00")
							End If
						Next
					End If
				Next
			End If

			If Visualization.FormatAllValues AndAlso Not Visualization.HideDecimals Then

				For vRowIndex As Integer = 1 To pTable.Rows.Count - 1
					If Model.QsTransposedTableMeasure.FromMeasure(Visualization.HyperCube.Measures(vRowIndex - 1)).UsesAutoFormat Then
						For Each vCell In pTable.Rows(vRowIndex).Cells
							If vCell.Type = Data.DataTableCellType.Data _
							 AndAlso vCell.ValueType = Data.DataTableCellValueType.Raw _
							 AndAlso vCell.Value IsNot Nothing _
							 AndAlso Data.TypeSupporter.IsOfNumericType(vCell.Value) Then
								vCell.Style.Format.SetValue("#,##0.00")
							End If
						Next
					End If
				Next

			End If

			If Not Visualization.FormatAllValues AndAlso Visualization.HideDecimals Then

				For vRowIndex As Integer = 1 To pTable.Rows.Count - 1
					If Model.QsTransposedTableMeasure.FromMeasure(Visualization.HyperCube.Measures(vRowIndex - 1)).UsesAutoFormat Then
						For Each vCell In pTable.Rows(vRowIndex).Cells
							If vCell.Type = Data.DataTableCellType.Data _
							 AndAlso vCell.ValueType = Data.DataTableCellValueType.Raw _
							 AndAlso vCell.Value IsNot Nothing _
							 AndAlso Data.TypeSupporter.IsOfNumericType(vCell.Value) Then
								vCell.Style.Format.SetValue("0")
							End If
						Next
					End If
				Next
			End If

			If Visualization.FormatAllValues AndAlso Visualization.HideDecimals Then

				For vRowIndex As Integer = 1 To pTable.Rows.Count - 1
					If Model.QsTransposedTableMeasure.FromMeasure(Visualization.HyperCube.Measures(vRowIndex - 1)).UsesAutoFormat Then
						For Each vCell In pTable.Rows(vRowIndex).Cells
							If vCell.Type = Data.DataTableCellType.Data _
							 AndAlso vCell.ValueType = Data.DataTableCellValueType.Raw _
							 AndAlso vCell.Value IsNot Nothing _
							 AndAlso Data.TypeSupporter.IsOfNumericType(vCell.Value) Then
								vCell.Style.Format.SetValue("#,##0")
							End If
						Next
					End If
				Next

			End If

			' This runs last, so it overrides the number formats above. Any header whose display
			' text contains a percent sign makes its whole column, header included, use a
			' one-decimal percent format. Under the usual custom format rules, that shows 0.125 as
			' 12.5%.
			For vColumnIndex As Integer = 1 To pTable.Rows.First.Cells.Count - 1
				With pTable.Rows.First.Cells(vColumnIndex)
					If .ValueType = Data.DataTableCellValueType.Raw AndAlso .Value IsNot Nothing _
					   AndAlso .GetDisplayValue.Contains("%") Then
						For Each vRow In pTable.Rows
							vRow.Cells(vColumnIndex).Style.Format.SetValue("0.0%")
						Next
					End If
				End With

			Next

		End Sub

	End Class
End Namespace
