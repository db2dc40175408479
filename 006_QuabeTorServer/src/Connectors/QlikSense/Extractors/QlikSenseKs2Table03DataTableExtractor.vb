' Turns a KS2 table 03 extraction into a comparison table. PostProcessExtraction adds four columns
' and writes headers from three effective titles. For each body row it fills in the differences
' and ratios of the third value against the first and second, then trims body rows to the
' visualization's limit. ApplyStyles reads the first column as a row marker ("t" for totals, "l"
' for list rows) and styles cells by fixed column index. It then inserts blank spacer columns,
' drops the first two columns, adds a thin second header row and merges the header cells over each
' difference/ratio pair. Those indices match the layout PostProcessExtraction builds, so changing
' either method means rechecking the other.
Namespace Connectors.QlikSense.Extractors
	''' <summary>
	''' Extractor for the QsKs2Table03 visualization; the constructor only forwards its arguments,
	''' and the work is done in the two overrides below.
	''' </summary>
	Friend Class QlikSenseKs2Table03DataTableExtractor
		Inherits QlikSenseKs2TableDataTableExtractor


#Region "Properties"

		''' <summary>
		''' Narrows the base visualization to QsKs2Table03 so its titles, alignments, formats, fonts
		''' and row limit can be read; DirectCast throws InvalidCastException when the visualization
		''' is of another type.
		''' </summary>
		Private ReadOnly Property Visualization As Connectors.QlikSense.Model.QsKs2Table03
            Get
                Return DirectCast(MyBase.Visualization, Connectors.QlikSense.Model.QsKs2Table03)
            End Get
        End Property

#End Region

#Region "Constructors"

        Friend Sub New(ByVal pAppConnector As QsAppConnector, ByVal pDatasourceObject As Persistency.Entities.DatasourceObject, ByVal pVisualization As Connectors.QlikSense.Model.QsVisualization, ByVal pParameters As Data.NamedValueCollection, ByVal pSettings As Data.NamedValueCollection)
			MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pParameters, pSettings)
        End Sub

#End Region

#Region "Methods"

        Protected Overrides Sub ExtractDataTableCellStyle(ByVal pCell As Data.DataTableCell, ByVal pQsCell As Connectors.QlikSense.Model.QsDataTableCell, ByVal pQsRow As Connectors.QlikSense.Model.QsDataTableRow)
            MyBase.ExtractDataTableCellStyle(pCell, pQsCell, pQsRow)

        End Sub

        Protected Overrides Sub PostProcessExtraction(pTable As Data.DataTable)

            'each KS2 table 03 gets titles
            Dim lCustomTitle1 As String = String.Empty
            Dim lCustomTitle2 As String = String.Empty
            Dim lCustomTitle3 As String = String.Empty

            ' The base processing runs first, so the table already holds its extracted rows and
            ' columns before they are rearranged here.
            MyBase.PostProcessExtraction(pTable)

            ' Each title falls back to its default only when the custom title is empty, so with no
            ' custom titles the captions read PY, PL, FC, FC-PY and FC-PL.
            lCustomTitle1 = GetEffectiveTitle1("PY")
            lCustomTitle2 = GetEffectiveTitle2("PL")
            lCustomTitle3 = GetEffectiveTitle3("FC")

            'add 4 blank collumns and the calculator column
            pTable.MoveColumn(0, 2)

            ' The header and formula code below addresses cells 2 to 9 by fixed index, so the
            ' table must have at least ten columns once these four are appended.
            For i As Integer = 1 To 4
                pTable.AddColumn(New Data.DataTableColumn(Data.DataTableColumnWidthType.Automatic))
            Next

            ' Widths are reset to automatic for every column, not only the new ones.
            For Each lColumn In pTable.Columns
                lColumn.SetAutomaticWidth()
            Next

            ' Row 0 is the caption row; the difference and ratio columns of each pair share one
            ' caption, which ApplyStyles later spans with a merged cell.
            With pTable.Rows.First

                ' Cell 2 heads the description column and is left blank.
                .Cells(2).Value = String.Empty
                .Cells(3).Value = lCustomTitle1
                .Cells(4).Value = lCustomTitle2
                .Cells(5).Value = lCustomTitle3

                ' Both the difference (6) and its ratio (7) carry title3-title1, e.g. FC-PY with
                ' default titles; cells 8 and 9 likewise carry FC-PL.
                .Cells(6).Value = lCustomTitle3 & "-" & lCustomTitle1
                .Cells(7).Value = lCustomTitle3 & "-" & lCustomTitle1
                .Cells(8).Value = lCustomTitle3 & "-" & lCustomTitle2
                .Cells(9).Value = lCustomTitle3 & "-" & lCustomTitle2

            End With

            'fill the multicolumn with the calculations, lets do it in the table now
            For i As Integer = 1 To pTable.Rows.Count - 1
                ' Row 0 is skipped because it holds captions. Example: with 100, 120 and 150 in
                ' cells 3, 4 and 5, cells 6 and 7 get 50 and 0.5, and cells 8 and 9 get 30 and
                ' 0.25. CDbl throws on non-numeric text, while a zero in cell 3 or 4 gives an
                ' infinite or NaN ratio rather than an error, because this is Double division.
                With pTable.Rows(i)

                    .Cells(6).Value = CDbl(.Cells(5).Value) - CDbl(.Cells(3).Value)
                    ' The ratio reads the difference just written to cell 6, so these two
                    ' assignments must stay in this order; the same holds for cells 8 and 9.
                    .Cells(7).Value = CDbl(.Cells(6).Value) / CDbl(.Cells(3).Value)

                    .Cells(8).Value = CDbl(.Cells(5).Value) - CDbl(.Cells(4).Value)
                    .Cells(9).Value = CDbl(.Cells(8).Value) / CDbl(.Cells(4).Value)

                End With
            Next

            'max. number of body rows
            While pTable.Rows.Count - 1 > Visualization.MaximumNumberOfBodyRows
                ' Rows are removed from the end only after every row was calculated, so the first
                ' body rows are kept; e.g. a limit of 3 on a header plus 5 body rows removes two.
                pTable.Rows.Remove(pTable.Rows.Last)
            End While

		End Sub

        ''' <summary>
        ''' Styles the table in a fixed sequence: clear borders, then list and total rows,
        ''' alignments, formats, fonts, spacer columns and cell types, and finally column removal,
        ''' the extra header row and merges. Indices used after the spacer insertion and the column
        ''' removal are shifted, so each index is valid only at its place in this sequence.
        ''' </summary>
        Protected Overrides Sub ApplyStyles(pTable As Data.DataTable)
            Dim lBodyFontName As String = String.Empty
            Dim lBodyFontSize As Byte = 12

            Dim lBodyTextColor As New Drawing.Color
            Dim lNumberSeparatorBackgroundColor As New Drawing.Color
            Dim lMinorBorderColor As New Drawing.Color
            Dim lMajorBorderColor As New Drawing.Color

            Dim lTitleAlignment As Data.HorizontalContentAlignment = Data.HorizontalContentAlignment.Left
            Dim lNumberAlignment As Data.HorizontalContentAlignment = Data.HorizontalContentAlignment.Left
            Dim lDescriptionalAlignment As Data.HorizontalContentAlignment = Data.HorizontalContentAlignment.Left
            Dim lNumberFormat As String = String.Empty
            Dim lPercentageFormat As String = String.Empty


            ' The lightest gray serves both as the list-row border colour and as a background fill
            ' in the new header row.
            lNumberSeparatorBackgroundColor = GetLightGray()
            lMinorBorderColor = GetMediumGray()
            lMajorBorderColor = GetDarkGray()

            lTitleAlignment = Visualization.TitleAlignment
            lNumberAlignment = Visualization.NumberAlignment
            lDescriptionalAlignment = Visualization.DescriptionAlignment
            lNumberFormat = Visualization.NumberFormat
            lPercentageFormat = Visualization.PercentageFormat

            'we want to start with a clean page all cells fully transparant, only the most manual formats should survive
            For Each lRow In pTable.Rows
                For Each lDataTableCell In lRow.Cells
                    With lDataTableCell
                        ' Only the four border line types are reset; colours, widths, fonts and
                        ' other style values stay as they were.
                        .Style.TopBorderLineType.SetValue(Data.LineType.None)
                        .Style.BottomBorderLineType.SetValue(Data.LineType.None)
                        .Style.LeftBorderLineType.SetValue(Data.LineType.None)
                        .Style.RightBorderLineType.SetValue(Data.LineType.None)
                    End With
                Next
            Next

            'list lines to get them blank backgrounds
            For Each lRow In pTable.Rows
                ' The first column holds the row marker; lowercasing its display value means both
                ' "L" and "l" mark a list row, which gets 1-pixel light gray rules above and
                ' below.
                If lRow.Cells.First.GetDisplayValue.ToLower = "l"c Then 'just the list lines
                    For Each lDataTableCell In lRow.Cells
                        With lDataTableCell.Style
                            'the top border of legenda rows
                            .TopBorderColor.SetValue(lNumberSeparatorBackgroundColor)
                            .TopBorderLineType.SetValue(Data.LineType.SingleSolid)
                            .TopBorderWidth.SetValue(1)

                            'the bottom border of legenda rows
                            .BottomBorderColor.SetValue(lNumberSeparatorBackgroundColor)
                            .BottomBorderLineType.SetValue(Data.LineType.SingleSolid)
                            .BottomBorderWidth.SetValue(1)
                        End With
                    Next
                End If
            Next

            'remove all borders from the cell titles
            If pTable.Rows.Count > 1 Then
                ' Row 1, the first body row, loses the top rule the list-row pass may have just
                ' given it; the guard avoids indexing a missing row when only the caption row
                ' exists.
                For Each lDataTableCell In pTable.Rows(1).Cells
                    lDataTableCell.Style.TopBorderLineType.SetValue(Data.LineType.None)
                Next
            End If

            'now the total rows
            For Each lRow In pTable.Rows
                ' Rows marked "t" or "T" are styled as totals.
                If lRow.Cells.First.GetDisplayValue.ToLower = "t"c Then 'just the total row
                    For Each lDataTableCell In lRow.Cells
                        With lDataTableCell.Style
                            'the standard bolding
                            .FontBold.SetValue(True)

                            'line above the totals row
                            .TopBorderColor.SetValue(lMajorBorderColor)
                            .TopBorderLineType.SetValue(Data.LineType.SingleSolid)
                            .TopBorderWidth.SetValue(2)

                            'give total row a bit of margin
                            .BottomPadding.SetValue(15)
                        End With
                    Next
                End If
            Next

            'apply the title alignment
            For Each lDataTableCell In pTable.Rows.First.Cells
                lDataTableCell.Style.HorizontalContentAlignment.SetValue(lTitleAlignment)
            Next

            'apply the description alignment
            For i As Integer = 1 To pTable.Rows.Count - 1
                ' Cell 2 holds the row description; numeric columns start at index 3.
                pTable.Rows(i).Cells(2).Style.HorizontalContentAlignment.SetValue(lDescriptionalAlignment)
            Next

            'apply the number alignment
            For i = 1 To pTable.Rows.Count - 1
                For j As Integer = 3 To pTable.Rows(i).Cells.Count - 1
                    pTable.Rows(i).Cells(j).Style.HorizontalContentAlignment.SetValue(lNumberAlignment)
                Next
            Next

            'apply the number format
            For i = 1 To pTable.Rows.Count - 1
                With pTable.Rows(i)
                    ' Cells 3 to 6 and 8 hold values and differences; 7 and 9 hold the ratios
                    ' computed in PostProcessExtraction.
                    .Cells(3).Style.Format.SetValue(lNumberFormat)
                    .Cells(4).Style.Format.SetValue(lNumberFormat)
                    .Cells(5).Style.Format.SetValue(lNumberFormat)
                    .Cells(6).Style.Format.SetValue(lNumberFormat)

                    'give all percentages a percentage format
                    .Cells(7).Style.Format.SetValue(lPercentageFormat)
                    .Cells(8).Style.Format.SetValue(lNumberFormat)
                    .Cells(9).Style.Format.SetValue(lPercentageFormat)
                End With
            Next

            lBodyFontName = Visualization.BodyFontName
            lBodyFontSize = Visualization.BodyFontSize
            lBodyTextColor = Visualization.BodyTextColor

            ' Every cell, caption row included, first gets the body font, size and colour; the
            ' next pass overrides only left-header cells.
            For i As Integer = 0 To pTable.Rows.Count - 1 'all rows be the same, except lines with scales
                For Each lCell As Data.DataTableCell In pTable.Rows(i).Cells
                    lCell.Style.FontName.SetValue(lBodyFontName)
                    lCell.Style.FontSize.SetValue(lBodyFontSize)
                    lCell.Style.TextColor.SetValue(lBodyTextColor)
                Next
            Next

            lBodyFontName = Visualization.TitleFontName
            lBodyFontSize = Visualization.TitleFontSize
            lBodyTextColor = Visualization.TitleTextColor

            'the titles have bold different set
            For i As Integer = 0 To pTable.Rows.Count - 1 'all rows be the same, except lines with scales
                For Each lCell As Data.DataTableCell In pTable.Rows(i).Cells
                    ' Cell types are tested as they stand on entry, since the type assignment
                    ' further down runs later. Every left-header cell gets the title font name,
                    ' but bold off, size and colour are set only in row 1.
                    If lCell.Type = Data.DataTableCellType.DataLeftHeader Then
                        lCell.Style.FontName.SetValue(lBodyFontName)

                        If i = 1 Then 'we do not want bolding and percentages to be overruled by the first title row
                            lCell.Style.FontBold.SetValue(False)
                            lCell.Style.FontSize.SetValue(lBodyFontSize)
                            lCell.Style.TextColor.SetValue(lBodyTextColor)
                        End If
                    End If
                Next
            Next

            'add the spaces
            For i As Integer = 3 To 15 Step 2
                ' Each insertion shifts later columns right, so stepping by 2 from 3 to 15 puts
                ' one 10-pixel spacer before each of the original columns 3 to 9, giving seven
                ' spacers and taking ten columns to seventeen.
                pTable.InsertColumn(i, New Data.DataTableColumn(Data.DataTableColumnWidthType.PixelsFromExpression, Persistency.Entities.Expression.FromConstant(10)))

                '...and apply the separator style
                For Each lRow As Data.DataTableRow In pTable.Rows
                    Dim lRowDataTableCell As Data.DataTableCell = lRow.Cells(i)

                    ' Every row, caption row included, gets a blank, borderless spacer cell.
                    ApplySeparatorCellStyle(lRowDataTableCell)
                Next
            Next

            'apply the types
            For Each lRow In pTable.Rows
                ' Rows with neither marker keep their current cell types.
                Select Case lRow.Cells.First.GetDisplayValue.ToLower
                    Case "t"c 'total row
                        For Each lDataTableCell In lRow.Cells
                            lDataTableCell.Type = Data.DataTableCellType.SubTotal
                        Next

                        lRow.Cells.First.Type = Data.DataTableCellType.SubTotalsLeftHeader
                    Case "l"c 'legenda/list row
                        For Each lDataTableCell In lRow.Cells
                            lDataTableCell.Type = Data.DataTableCellType.Data
                        Next

                        lRow.Cells.First.Type = Data.DataTableCellType.DataLeftHeader
                    Case Else
                        'undefined
                End Select
            Next

            ' After both removals everything shifts left by two: the description column is 0 and
            ' the data columns sit at even indices 2 to 14 with spacers between, e.g. the FC-PY
            ' difference at 8 and its ratio at 10.
            pTable.RemoveColumn(0) 'remove the technical t/l/f column
            pTable.RemoveColumn(0) 'remove the total title

            'add new top title row(s)
            pTable.Rows.Insert(1, New Data.DataTableRow)

            ' The new row 1 copies each caption cell so it inherits the caption styles, then
            ' becomes an empty 5-pixel strip with 1-point font and no padding; the per-cell styles
            ' below draw its rules and bands.
            For i As Integer = 0 To pTable.Rows.First.Cells.Count - 1
                Dim lTopTitleRow As Data.DataTableRow = pTable.Rows(1)

                lTopTitleRow.Cells.Add(pTable.Rows.First.Cells(i).GetCopy)

                lTopTitleRow.HeightType = Data.DataTableRowHeightType.PixelsFromExpression
                lTopTitleRow.HeightExpression = Persistency.Entities.Expression.FromConstant(5)

                With lTopTitleRow.Cells.Last
                    .Type = Data.DataTableCellType.DataTopHeader
                    .Style.FontSize.SetValue(1)
                    .Style.TopPadding.SetValue(0)
                    .Style.BottomPadding.SetValue(0)

                    .Value = String.Empty
                    .ValueType = Data.DataTableCellValueType.Raw
                End With
            Next

            'top border single
            With pTable.Rows(1).Cells(0).Style
                ' Cell 0 is the description column: a 2-pixel dark rule on top and no fill.
                .TopBorderLineType.SetValue(Data.LineType.SingleSolid)
                .TopBorderColor.SetValue(lMajorBorderColor)
                .TopBorderWidth.SetValue(2)

                .BottomBorderLineType.SetValue(Data.LineType.None)
                .BackgroundPattern.SetValue(Data.TexturePattern.None)
            End With

            'actio row style
            With pTable.Rows(1).Cells(2).Style
                ' Cell 2 is the first title column, filled solid light gray.
                .BottomBorderLineType.SetValue(Data.LineType.SingleSolid)
                .BottomBorderColor.SetValue(lNumberSeparatorBackgroundColor)
                .BottomBorderWidth.SetValue(1)
                .BackgroundPattern.SetValue(Data.TexturePattern.Solid)
                .BackgroundColor.SetValue(lNumberSeparatorBackgroundColor)
            End With

            'column titles
            With pTable.Rows(1).Cells(4).Style
                ' Cell 4 is the second title column, with a thin dark rule above and a light rule
                ' below.
                .TopBorderLineType.SetValue(Data.LineType.SingleSolid)
                .TopBorderColor.SetValue(lMajorBorderColor)
                .TopBorderWidth.SetValue(1)

                .BottomBorderLineType.SetValue(Data.LineType.SingleSolid)
                .BottomBorderColor.SetValue(lNumberSeparatorBackgroundColor)
                .BottomBorderWidth.SetValue(1)
            End With

            'make the multiheader row
            With pTable.Rows(1).Cells(6).Style
                ' Cell 6 is the third title column, shown as a striped medium-gray band.
                .TopBorderLineType.SetValue(Data.LineType.SingleSolid)
                .TopBorderColor.SetValue(lNumberSeparatorBackgroundColor)
                .TopBorderWidth.SetValue(1)
                .BackgroundPattern.SetValue(Data.TexturePattern.DiagonalUpwardStripes)
                .BackgroundColor.SetValue(lMinorBorderColor)
            End With

            'now the total case
            With pTable.Rows(1).Cells(8).Style
                ' Cells 8 and 12 start the two difference/ratio groups; the merges below span each
                ' of them over three columns.
                .TopBorderLineType.SetValue(Data.LineType.SingleSolid)
                .TopBorderColor.SetValue(lMajorBorderColor)
                .TopBorderWidth.SetValue(2)

                .BottomBorderLineType.SetValue(Data.LineType.None)
                .BackgroundPattern.SetValue(Data.TexturePattern.None)
            End With

            'and the triple totals
            With pTable.Rows(1).Cells(12).Style
                .TopBorderLineType.SetValue(Data.LineType.SingleSolid)
                .TopBorderColor.SetValue(lMajorBorderColor)
                .TopBorderWidth.SetValue(2)

                .BottomBorderLineType.SetValue(Data.LineType.None)
                .BackgroundPattern.SetValue(Data.TexturePattern.None)
            End With

            'merge the first row collumns and the second row columns
            pTable.Rows.First.Cells(8).MergeHorizontally = True
            ' Each merge covers three cells, e.g. 8, 9 and 10 are the FC-PY difference, a spacer
            ' and the FC-PY ratio, so their shared caption shows once; 12 to 14 do the same for
            ' FC-PL, in both header rows.
            pTable.Rows.First.Cells(8).MergedCellCount = 3
            pTable.Rows.First.Cells(8).HorizontallyMergedCellsContentAlignment = lTitleAlignment

            pTable.Rows(1).Cells(8).MergeHorizontally = True
            pTable.Rows(1).Cells(8).MergedCellCount = 3
            pTable.Rows(1).Cells(8).HorizontallyMergedCellsContentAlignment = lTitleAlignment

            pTable.Rows.First.Cells(12).MergeHorizontally = True
            pTable.Rows.First.Cells(12).MergedCellCount = 3
            pTable.Rows.First.Cells(12).HorizontallyMergedCellsContentAlignment = lTitleAlignment

            pTable.Rows(1).Cells(12).MergeHorizontally = True
            pTable.Rows(1).Cells(12).MergedCellCount = 3
            pTable.Rows(1).Cells(12).HorizontallyMergedCellsContentAlignment = lTitleAlignment

        End Sub

#End Region

    End Class
End Namespace
